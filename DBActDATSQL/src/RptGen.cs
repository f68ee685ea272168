/*
 * Builds report data sets on top of one shared base query. Each public method asks
 * PayStage.SelectBaseCmd for a command built from the same ten arguments and embeds that command's
 * SQL text as a derived table inside its own summarising SELECT. It then writes the combined text
 * back onto the same command, runs it through DBSQLTool.GetDBTable, and names the resulting table.
 * The methods differ in how they group: by case alone, by case and level-3 plan, by case and first
 * letter of the plan code, by that letter and description, by outlay code and pay date, or not at
 * all. Per-thread fields carry the query text and command between the build and run steps, and
 * every call assigns both before reading them.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using MyLibrary;
using MyDBTools;
using Sys.BusinessLayer.Info;

namespace DB.Act.DAT.SQL
{
    /// <summary>
    /// All members are static. Each method passes every one of its arguments straight to
    /// PayStage.SelectBaseCmd, connection string included. Only SelectGen01_3Data also reads an
    /// argument itself, binding pTypeMulti to its own outer filter.
    /// </summary>
    public class RptGen
    {
        /// <summary>
        /// The query and command fields are kept per thread and reused by every method. Each call
        /// overwrites them before it runs, so the table a call returns comes from the command that
        /// same call built.
        /// </summary>
        [ThreadStatic]
        static private string gSql = "";
        /// <summary>
        /// A [ThreadStatic] field initializer runs only on the thread that first touches the class,
        /// so on any other thread gSql starts as null rather than the empty string and gCmd as
        /// null. Nothing reads either field before a method assigns it.
        /// </summary>
        [ThreadStatic]
        static private SqlCommand gCmd = null;
        /// <summary>
        /// Not per-thread: typeof(RptGen).Name gives "RptGen", set once for the whole process.
        /// Nothing in the class assigns it again.
        /// </summary>
        static private string gDbName = typeof(RptGen).Name;

        public static DataTable SelectGen01_4Data(
            string pSELECT,     string pWHERE,      string pORDER,
            object pacmYear,    object pacmNo,      object pacpPayYear,     object pacpPayNo,   object pacpPayNoPrv,
            object pTypeMulti,  string pConnectionString)
        {
            // Starts from the command PayStage builds, not a new one. Its parameters stay
            // attached, and the outer query below uses @acpPayNo and @acpPayNoPrv without setting
            // them here.
            gCmd = PayStage.SelectBaseCmd(
                    pSELECT,    pWHERE,         pORDER, 
                    pacmYear,   pacmNo,         pacpPayYear,    pacpPayNo,      pacpPayNoPrv,
                    pTypeMulti, pConnectionString);

            // Groups only by case and pay year, so each case gets one row and one voucher slip.
            // Type and PlanCode go through MAX, so when a case mixes kinds or plans, the
            // alphabetically greatest value wins.
            gSql = @"
SELECT
    --[Type], acmYear, acmNoTop, acmNo1, acpPayYear
    --, (CASE WHEN SUBSTRING(acvPlanCode, 1, 1)='A' THEN SUBSTRING(acvPlanCode, 1, 1) ELSE P.plnPlanCode END) AS PlanCode
    --, [Type] + '-' + (CASE WHEN SUBSTRING(acvPlanCode, 1, 1)='A' THEN SUBSTRING(acvPlanCode, 1, 1) ELSE P.plnPlanCode END) AS GroupField
    MAX([Type]) AS [Type], acmYear, acmNoTop, acmNo1, acpPayYear
    , MAX((CASE WHEN SUBSTRING(acvPlanCode, 1, 1)='A' THEN SUBSTRING(acvPlanCode, 1, 1) ELSE P.plnPlanCode END)) AS PlanCode
    , MAX([Type]) + '-' + MAX((CASE WHEN SUBSTRING(acvPlanCode, 1, 1)='A' THEN SUBSTRING(acvPlanCode, 1, 1) ELSE P.plnPlanCode END)) AS GroupField    
    , SUM(ISNULL(acvMoney, 0)) AS acvMoney
    , SUM(ISNULL(acvAdjustMoney, 0)) AS acvAdjustMoney
    , (SELECT TOP 1 sysOrgName FROM basBaseData) AS AgentName
    , (SELECT acmWordNum FROM actMain WHERE acmYear=A.acmYear AND acmNo=A.acmNoTop) AS acmWordNum
    , (SELECT acmWordNum FROM actMain WHERE acmYear=A.acmYear AND acmNo=A.acmNoTop)
        + '-' + CAST(A.acmNo1 AS NVARCHAR)
        + '-' + CAST(ISNULL((SELECT TOP 1 acpPayNo FROM actPay
                         WHERE acmYear=A.acmYear AND acmNo=A.acmNoTop
                           AND acpPayYear=A.acpPayYear AND NULLIF(acpPayNoPrv, 0)=@acpPayNoPrv)
                , @acpPayNo) AS NVARCHAR) AS BarCode
    , COUNT(DISTINCT A.acvPlanCode) AS [計畫個數]
    , COUNT(DISTINCT CAST(A.acvOutlayYear AS NVARCHAR) + ':' + A.acvOutlayCode) AS [用途別個數]

    ---- ↓↓ 底下欄位都重複
    , MAX(A.acpProdVisaKind) AS acpProdVisaKind
    , MAX(A.acpEtcPayment) AS acpEtcPayment
    , MAX(A.acpEtcPayWordNum) AS acpEtcPayWordNum

    , MAX(A.acpPayMonth) AS acpPayMonth, MAX(A.acpPayDay) AS acpPayDay, /*MAX(A.acpPayKind) AS acpPayKind
    , MAX(A.acpBgtUnitNo) AS acpBgtUnitNo,*/ MAX(A.acpMarkDate) AS acpMarkDate, MAX(A.acpTeaCode) AS acpTeaCode
    , MAX(A.acpMarkUnitNo) AS acpMarkUnitNo, MAX(A.acpMarkUnitSubNo) AS acpMarkUnitSubNo
    , MAX(A.acpMarkUserNo) AS acpMarkUserNo, MAX(A.acpMoney) AS acpMoney, MAX(A.acpMemo) AS acpMemo
    , /*MAX(A.acpDtlMoney) AS acpDtlMoney,*/ MAX(A.acpPayCnt) AS acpPayCnt
    , MAX(A.acpGroupNo) AS acpGroupNo, MAX(A.acpCreateDTime) AS acpCreateDTime, MAX(A.acpCreateUser) AS acpCreateUser
    , MAX(A.acpModifyDTime) AS acpModifyDTime, MAX(A.acpModifyUser) AS acpModifyUser, MAX(A.acpPassFlag) AS acpPassFlag
    , MAX(A.acpPassDate) AS acpPassDate, MAX(A.acpPassMoney) AS acpPassMoney, MAX(A.acpPassBat) AS acpPassBat
    , MAX(A.acpPassMemo) AS acpPassMemo, MAX(A.acpPassDTime) AS acpPassDTime, MAX(A.acpPassUser) AS acpPassUser
    , /*MAX(A.acpBasePrice) AS acpBasePrice, MAX(A.acmNo1) AS acmNo1,*/ MAX(A.acpPayName) AS acpPayName
    , MAX(A.acmDate) AS acmDate, MAX(A.acpUnitPassFlag) AS acpUnitPassFlag, MAX(A.acpUnitPassDate) AS acpUnitPassDate
    , MAX(A.acpUnitPassDTime) AS acpUnitPassDTime, MAX(A.acpUnitPassUser) AS acpUnitPassUser
    , MAX(A.acpUnitPassMoney) AS acpUnitPassMoney, MAX(A.acpUnitPassMemo) AS acpUnitPassMemo
    , /*MAX(A.FK_VisaNo) AS FK_VisaNo, MAX(A.acpAutoPrePayFlag) AS acpAutoPrePayFlag
    ,*/ MAX(A.acpSubMemo) AS acpSubMemo, MAX(A.acpReadyFlag) AS acpReadyFlag
    , MAX(A.acpUserModifyDTime) AS acpUserModifyDTime, /*MAX(A.acpPayHour) AS acpPayHour
    , MAX(A.acpReturnDate) AS acpReturnDate, MAX(A.acpPrePayDate) AS acpPrePayDate
    ,*/ MAX(A.acpPrePayName) AS acpPrePayName
    ---- ↑↑ 底下欄位都重複
  FROM
(
    " + gCmd.CommandText + @"
) A
  LEFT JOIN codPlanCode P ON P.codCodeVer=A.acmYear AND A.acvPlanCode LIKE P.plnPlanCode + '%'
    --AND P.plnLevel=3
    AND P.plnLevel=1
-- 範例署因為全部都要做詳清單，所以只要印出一張黏存單。 IN 105/07/20
-- 105.7.19 動支編號是 10501714 基金的一般案件報支 黏存單會印出二張
-- 因此不需區分 plnPlanCode AND [Type](核銷,預撥...) 
-- GROUP BY [Type], acmYear, acmNoTop, acmNo1, acpPayYear
--    , (CASE WHEN SUBSTRING(acvPlanCode, 1, 1)='A' THEN SUBSTRING(acvPlanCode, 1, 1) ELSE P.plnPlanCode END)
 GROUP BY acmYear, acmNoTop, acmNo1, acpPayYear
-- ORDER BY [Type], acmYear, acmNoTop, acmNo1, acpPayYear
--    , (CASE WHEN SUBSTRING(acvPlanCode, 1, 1)='A' THEN SUBSTRING(acvPlanCode, 1, 1) ELSE P.plnPlanCode END)
 ORDER BY acmYear, acmNoTop, acmNo1, acpPayYear

";

            // Replaces the base text with the wrapping query on the same command object, so the
            // base parameters are still in place when it runs.
            gCmd.CommandText = gSql;
            // The base query must expose Type, acvPlanCode, acvMoney, acvAdjustMoney,
            // acvOutlayYear, acvOutlayCode, the case keys and every acp column aggregated above,
            // or this execution fails. The ref argument lets the helper replace the object stored
            // in gCmd, and nothing later in the method reads gCmd.
            DataTable dt = DBSQLTool.GetDBTable(ref gCmd);
            // Every method names its table after this class, so callers can't tell the result sets
            // apart by name.
            dt.TableName = gDbName;

            // An empty base result gives an empty table, because GROUP BY produces no groups. For
            // GroupField, details with plan codes 'A10' (mapped to 'A') and 'B20' (mapped to a
            // matching level-1 code, say 'B2') and types 'T1' and 'T2' give MAX values 'B2' and
            // 'T2', so 'T2-B2'. A case with no 'A' code and no level-1 match gets a NULL PlanCode
            // and a NULL GroupField.
            return dt;
        }
        /// <summary>
        /// Same shape as SelectGen01_4Data, but it joins level-3 plan codes and groups by the
        /// matched code, so a case spread over several level-3 plans returns one row per plan, each
        /// with its own sums. Every codPlanCode row whose code is a prefix of a detail's plan code
        /// joins separately, so a detail prefixed by two level-3 codes adds its money to both
        /// groups.
        /// </summary>
        public static DataTable SelectGen01_1Data(
            string pSELECT,     string pWHERE,      string pORDER,
            object pacmYear,    object pacmNo,      object pacpPayYear,     object pacpPayNo,   object pacpPayNoPrv,
            object pTypeMulti,  string pConnectionString)
        {
            // The wrapper reads acmYear, acmNoTop, acmNo1, acpPayYear and the acv and acp columns
            // by name. The base command's text must expose all of them under those names.
            gCmd = PayStage.SelectBaseCmd(
                    pSELECT,    pWHERE,         pORDER, 
                    pacmYear,   pacmNo,         pacpPayYear,    pacpPayNo,      pacpPayNoPrv,
                    pTypeMulti, pConnectionString);

            // One row per case and level-3 plan. Details with no level-3 prefix match fall into a
            // single group whose GroupField is NULL.
            gSql = @"
SELECT
    acmYear, acmNoTop, acmNo1, acpPayYear
    , P.plnPlanCode AS GroupField
    , SUM(ISNULL(acvMoney, 0)) AS acvMoney
    , SUM(ISNULL(acvAdjustMoney, 0)) AS acvAdjustMoney
    , (SELECT TOP 1 sysOrgName FROM basBaseData) AS AgentName
    , (SELECT acmWordNum FROM actMain WHERE acmYear=A.acmYear AND acmNo=A.acmNoTop) AS acmWordNum
    , (SELECT acmWordNum FROM actMain WHERE acmYear=A.acmYear AND acmNo=A.acmNoTop)
        + '-' + CAST(A.acmNo1 AS NVARCHAR)
        + '-' + CAST(ISNULL((SELECT TOP 1 acpPayNo FROM actPay
                         WHERE acmYear=A.acmYear AND acmNo=A.acmNoTop
                           AND acpPayYear=A.acpPayYear AND NULLIF(acpPayNoPrv, 0)=@acpPayNoPrv)
                , @acpPayNo) AS NVARCHAR) AS BarCode
    , COUNT(DISTINCT A.acvPlanCode) AS [計畫個數]
    , COUNT(DISTINCT CAST(A.acvOutlayYear AS NVARCHAR) + ':' + A.acvOutlayCode) AS [用途別個數]

    ---- ↓↓ 底下欄位都重複
    , MAX(A.acpProdVisaKind) AS acpProdVisaKind
    , MAX(A.acpEtcPayment) AS acpEtcPayment
    , MAX(A.acpEtcPayWordNum) AS acpEtcPayWordNum

    , MAX(A.acpPayMonth) AS acpPayMonth, MAX(A.acpPayDay) AS acpPayDay, /*MAX(A.acpPayKind) AS acpPayKind
    , MAX(A.acpBgtUnitNo) AS acpBgtUnitNo,*/ MAX(A.acpMarkDate) AS acpMarkDate, MAX(A.acpTeaCode) AS acpTeaCode
    , MAX(A.acpMarkUnitNo) AS acpMarkUnitNo, MAX(A.acpMarkUnitSubNo) AS acpMarkUnitSubNo
    , MAX(A.acpMarkUserNo) AS acpMarkUserNo, MAX(A.acpMoney) AS acpMoney, MAX(A.acpMemo) AS acpMemo
    , /*MAX(A.acpDtlMoney) AS acpDtlMoney,*/ MAX(A.acpPayCnt) AS acpPayCnt
    , MAX(A.acpGroupNo) AS acpGroupNo, MAX(A.acpCreateDTime) AS acpCreateDTime, MAX(A.acpCreateUser) AS acpCreateUser
    , MAX(A.acpModifyDTime) AS acpModifyDTime, MAX(A.acpModifyUser) AS acpModifyUser, MAX(A.acpPassFlag) AS acpPassFlag
    , MAX(A.acpPassDate) AS acpPassDate, MAX(A.acpPassMoney) AS acpPassMoney, MAX(A.acpPassBat) AS acpPassBat
    , MAX(A.acpPassMemo) AS acpPassMemo, MAX(A.acpPassDTime) AS acpPassDTime, MAX(A.acpPassUser) AS acpPassUser
    , /*MAX(A.acpBasePrice) AS acpBasePrice, MAX(A.acmNo1) AS acmNo1,*/ MAX(A.acpPayName) AS acpPayName
    , MAX(A.acmDate) AS acmDate, MAX(A.acpUnitPassFlag) AS acpUnitPassFlag, MAX(A.acpUnitPassDate) AS acpUnitPassDate
    , MAX(A.acpUnitPassDTime) AS acpUnitPassDTime, MAX(A.acpUnitPassUser) AS acpUnitPassUser
    , MAX(A.acpUnitPassMoney) AS acpUnitPassMoney, MAX(A.acpUnitPassMemo) AS acpUnitPassMemo
    , /*MAX(A.FK_VisaNo) AS FK_VisaNo, MAX(A.acpAutoPrePayFlag) AS acpAutoPrePayFlag
    ,*/ MAX(A.acpSubMemo) AS acpSubMemo, MAX(A.acpReadyFlag) AS acpReadyFlag
    , MAX(A.acpUserModifyDTime) AS acpUserModifyDTime, /*MAX(A.acpPayHour) AS acpPayHour
    , MAX(A.acpReturnDate) AS acpReturnDate, MAX(A.acpPrePayDate) AS acpPrePayDate
    ,*/ MAX(A.acpPrePayName) AS acpPrePayName
    ---- ↑↑ 底下欄位都重複
  FROM
(
    " + gCmd.CommandText + @"
) A
  LEFT JOIN codPlanCode P ON P.codCodeVer=A.acmYear AND A.acvPlanCode LIKE P.plnPlanCode + '%'
    AND P.plnLevel=3
 GROUP BY acmYear, acmNoTop, acmNo1, acpPayYear, P.plnPlanCode
 ORDER BY acmYear, acmNoTop, acmNo1, acpPayYear, P.plnPlanCode
";

            // This assignment has to follow the construction of gSql, because that construction
            // reads gCmd.CommandText. Assigning first would send whatever gSql last held on this
            // thread.
            gCmd.CommandText = gSql;
            // [用途別個數] counts distinct keys made of year, colon and outlay code. For example, rows
            // (105, '21'), (105, '21') and (106, '21') give '105:21' and '106:21', so 2. A NULL
            // outlay code makes the key NULL, and COUNT skips it.
            DataTable dt = DBSQLTool.GetDBTable(ref gCmd);
            dt.TableName = gDbName;

            // ISNULL turns each NULL acvMoney or acvAdjustMoney into 0 before summing, so a group
            // whose values are all NULL reports 0 rather than NULL.
            return dt;
        }
        /// <summary>
        /// Splits each case by the first character of acvPlanCode: plan codes 'A12' and 'A34' share
        /// a group, while 'B56' gets its own. A NULL plan code gives a NULL GroupField and forms a
        /// separate group.
        /// </summary>
        public static DataTable SelectGen01_2Data(
            string pSELECT,     string pWHERE,      string pORDER,
            object pacmYear,    object pacmNo,      object pacpPayYear,     object pacpPayNo,   object pacpPayNoPrv,
            object pTypeMulti,  string pConnectionString)
        {
            // Because [計畫個數] counts distinct P.plnPlanCode here, details 'A1201' and 'A1202' under
            // one level-3 code 'A12' count 1. SelectGen01_1Data counts the detail codes themselves
            // and would report 2 for them.
            gCmd = PayStage.SelectBaseCmd(
                    pSELECT,    pWHERE,         pORDER, 
                    pacmYear,   pacmNo,         pacpPayYear,    pacpPayNo,      pacpPayNoPrv,
                    pTypeMulti, pConnectionString);

            // One row per case and first letter of the plan code. The plan count here counts
            // matched level-3 codes, and a detail with no match adds nothing to it.
            gSql = @"
SELECT
    acmYear, acmNoTop, acmNo1, acpPayYear
    --, (CASE WHEN acvDesc IS NOT NULL THEN '1' ELSE '0' END) AS GroupField
    , SUBSTRING(acvPlanCode, 1, 1) AS GroupField
    , SUM(ISNULL(acvMoney, 0)) AS acvMoney
    , SUM(ISNULL(acvAdjustMoney, 0)) AS acvAdjustMoney
    , (SELECT TOP 1 sysOrgName FROM basBaseData) AS AgentName
    , (SELECT acmWordNum FROM actMain WHERE acmYear=A.acmYear AND acmNo=A.acmNoTop) AS acmWordNum
    , (SELECT acmWordNum FROM actMain WHERE acmYear=A.acmYear AND acmNo=A.acmNoTop)
        + '-' + CAST(A.acmNo1 AS NVARCHAR)
        + '-' + CAST(ISNULL((SELECT TOP 1 acpPayNo FROM actPay
                         WHERE acmYear=A.acmYear AND acmNo=A.acmNoTop
                           AND acpPayYear=A.acpPayYear AND NULLIF(acpPayNoPrv, 0)=@acpPayNoPrv)
                , @acpPayNo) AS NVARCHAR) AS BarCode
    , COUNT(DISTINCT P.plnPlanCode) AS [計畫個數]
    , COUNT(DISTINCT CAST(A.acvOutlayYear AS NVARCHAR) + ':' + A.acvOutlayCode) AS [用途別個數]

    ---- ↓↓ 底下欄位都重複
    , MAX(A.acpProdVisaKind) AS acpProdVisaKind
    , MAX(A.acpEtcPayment) AS acpEtcPayment
    , MAX(A.acpEtcPayWordNum) AS acpEtcPayWordNum

    , MAX(A.acpPayMonth) AS acpPayMonth, MAX(A.acpPayDay) AS acpPayDay, /*MAX(A.acpPayKind) AS acpPayKind
    , MAX(A.acpBgtUnitNo) AS acpBgtUnitNo,*/ MAX(A.acpMarkDate) AS acpMarkDate, MAX(A.acpTeaCode) AS acpTeaCode
    , MAX(A.acpMarkUnitNo) AS acpMarkUnitNo, MAX(A.acpMarkUnitSubNo) AS acpMarkUnitSubNo
    , MAX(A.acpMarkUserNo) AS acpMarkUserNo, MAX(A.acpMoney) AS acpMoney, MAX(A.acpMemo) AS acpMemo
    , /*MAX(A.acpDtlMoney) AS acpDtlMoney,*/ MAX(A.acpPayCnt) AS acpPayCnt
    , MAX(A.acpGroupNo) AS acpGroupNo, MAX(A.acpCreateDTime) AS acpCreateDTime, MAX(A.acpCreateUser) AS acpCreateUser
    , MAX(A.acpModifyDTime) AS acpModifyDTime, MAX(A.acpModifyUser) AS acpModifyUser, MAX(A.acpPassFlag) AS acpPassFlag
    , MAX(A.acpPassDate) AS acpPassDate, MAX(A.acpPassMoney) AS acpPassMoney, MAX(A.acpPassBat) AS acpPassBat
    , MAX(A.acpPassMemo) AS acpPassMemo, MAX(A.acpPassDTime) AS acpPassDTime, MAX(A.acpPassUser) AS acpPassUser
    , /*MAX(A.acpBasePrice) AS acpBasePrice, MAX(A.acmNo1) AS acmNo1,*/ MAX(A.acpPayName) AS acpPayName
    , MAX(A.acmDate) AS acmDate, MAX(A.acpUnitPassFlag) AS acpUnitPassFlag, MAX(A.acpUnitPassDate) AS acpUnitPassDate
    , MAX(A.acpUnitPassDTime) AS acpUnitPassDTime, MAX(A.acpUnitPassUser) AS acpUnitPassUser
    , MAX(A.acpUnitPassMoney) AS acpUnitPassMoney, MAX(A.acpUnitPassMemo) AS acpUnitPassMemo
    , /*MAX(A.FK_VisaNo) AS FK_VisaNo, MAX(A.acpAutoPrePayFlag) AS acpAutoPrePayFlag
    ,*/ MAX(A.acpSubMemo) AS acpSubMemo, MAX(A.acpReadyFlag) AS acpReadyFlag
    , MAX(A.acpUserModifyDTime) AS acpUserModifyDTime, /*MAX(A.acpPayHour) AS acpPayHour
    , MAX(A.acpReturnDate) AS acpReturnDate, MAX(A.acpPrePayDate) AS acpPrePayDate
    ,*/ MAX(A.acpPrePayName) AS acpPrePayName
    ---- ↑↑ 底下欄位都重複
  FROM
(
    " + gCmd.CommandText + @"
) A
  LEFT JOIN codPlanCode P ON P.codCodeVer=A.acmYear AND A.acvPlanCode LIKE P.plnPlanCode + '%'
    AND P.plnLevel=3
 --GROUP BY acmYear, acmNoTop, acmNo1, acpPayYear, (CASE WHEN acvDesc IS NOT NULL THEN '1' ELSE '0' END)
 --ORDER BY acmYear, acmNoTop, acmNo1, acpPayYear, (CASE WHEN acvDesc IS NOT NULL THEN '1' ELSE '0' END)
 GROUP BY acmYear, acmNoTop, acmNo1, acpPayYear, SUBSTRING(acvPlanCode, 1, 1)
 ORDER BY acmYear, acmNoTop, acmNo1, acpPayYear, SUBSTRING(acvPlanCode, 1, 1)
";

            // The LEFT JOIN keeps details with no level-3 match. They still add to the money sums
            // and to [用途別個數], only not to [計畫個數].
            gCmd.CommandText = gSql;
            // CAST to NVARCHAR with no length gives at most 30 characters in SQL Server. Under the
            // default concatenation setting, a NULL acmWordNum makes the whole BarCode NULL.
            DataTable dt = DBSQLTool.GetDBTable(ref gCmd);
            dt.TableName = gDbName;

            // Rows arrive sorted by case, pay year and first letter, so all groups of one case
            // come out next to each other.
            return dt;
        }
        public static DataTable SelectGen01_3Data(
            string pSELECT,     string pWHERE,      string pORDER,
            object pacmYear,    object pacmNo,      object pacpPayYear,     object pacpPayNo,   object pacpPayNoPrv,
            object pTypeMulti,  string pConnectionString)
        {
            // acmWorkUnitNo must also come out of the base query, since both the department join
            // and the fallback read it. In a case whose rows carry different units, MAX compares
            // the department names and raw unit numbers as strings and keeps the greatest.
            gCmd = PayStage.SelectBaseCmd(
                    pSELECT,    pWHERE,         pORDER, 
                    pacmYear,   pacmNo,         pacpPayYear,    pacpPayNo,      pacpPayNoPrv,
                    pTypeMulti, pConnectionString);

            // One row per case. dptName shows the department name, and falls back to the raw work
            // unit number when no department row matches. MAX picks one value per case.
            gSql = @"
SELECT
    acmYear, acmNoTop, acmNo1, acpPayYear
    , acmNoTop AS GroupField
    , SUM(ISNULL(acvMoney, 0)) AS acvMoney
    , SUM(ISNULL(acvAdjustMoney, 0)) AS acvAdjustMoney
    , (SELECT TOP 1 sysOrgName FROM basBaseData) AS AgentName
    , (SELECT acmWordNum FROM actMain WHERE acmYear=A.acmYear AND acmNo=A.acmNoTop) AS acmWordNum
    , (SELECT acmWordNum FROM actMain WHERE acmYear=A.acmYear AND acmNo=A.acmNoTop)
        + '-' + CAST(A.acmNo1 AS NVARCHAR)
        + '-' + CAST(ISNULL((SELECT TOP 1 acpPayNo FROM actPay
                         WHERE acmYear=A.acmYear AND acmNo=A.acmNoTop
                           AND acpPayYear=A.acpPayYear AND NULLIF(acpPayNoPrv, 0)=@acpPayNoPrv)
                , @acpPayNo) AS NVARCHAR) AS BarCode
    , COUNT(DISTINCT A.acvPlanCode) AS [計畫個數]
    , COUNT(DISTINCT CAST(A.acvOutlayYear AS NVARCHAR) + ':' + A.acvOutlayCode) AS [用途別個數]

    --, MAX(ISNULL(D.dptName, A.acpMarkUnitNo)) AS dptName
    , MAX(ISNULL(D.dptName, A.acmWorkUnitNo)) AS dptName

    ---- ↓↓ 底下欄位都重複
    , MAX(A.acpProdVisaKind) AS acpProdVisaKind
    , MAX(A.acpEtcPayment) AS acpEtcPayment
    , MAX(A.acpEtcPayWordNum) AS acpEtcPayWordNum

    , MAX(A.acpPayMonth) AS acpPayMonth, MAX(A.acpPayDay) AS acpPayDay, /*MAX(A.acpPayKind) AS acpPayKind
    , MAX(A.acpBgtUnitNo) AS acpBgtUnitNo,*/ MAX(A.acpMarkDate) AS acpMarkDate, MAX(A.acpTeaCode) AS acpTeaCode
    , MAX(A.acpMarkUnitNo) AS acpMarkUnitNo, MAX(A.acpMarkUnitSubNo) AS acpMarkUnitSubNo
    , MAX(A.acpMarkUserNo) AS acpMarkUserNo, MAX(A.acpMoney) AS acpMoney, MAX(A.acpMemo) AS acpMemo
    , /*MAX(A.acpDtlMoney) AS acpDtlMoney,*/ MAX(A.acpPayCnt) AS acpPayCnt
    , MAX(A.acpGroupNo) AS acpGroupNo, MAX(A.acpCreateDTime) AS acpCreateDTime, MAX(A.acpCreateUser) AS acpCreateUser
    , MAX(A.acpModifyDTime) AS acpModifyDTime, MAX(A.acpModifyUser) AS acpModifyUser, MAX(A.acpPassFlag) AS acpPassFlag
    , MAX(A.acpPassDate) AS acpPassDate, MAX(A.acpPassMoney) AS acpPassMoney, MAX(A.acpPassBat) AS acpPassBat
    , MAX(A.acpPassMemo) AS acpPassMemo, MAX(A.acpPassDTime) AS acpPassDTime, MAX(A.acpPassUser) AS acpPassUser
    , /*MAX(A.acpBasePrice) AS acpBasePrice, MAX(A.acmNo1) AS acmNo1,*/ MAX(A.acpPayName) AS acpPayName
    , MAX(A.acmDate) AS acmDate, MAX(A.acpUnitPassFlag) AS acpUnitPassFlag, MAX(A.acpUnitPassDate) AS acpUnitPassDate
    , MAX(A.acpUnitPassDTime) AS acpUnitPassDTime, MAX(A.acpUnitPassUser) AS acpUnitPassUser
    , MAX(A.acpUnitPassMoney) AS acpUnitPassMoney, MAX(A.acpUnitPassMemo) AS acpUnitPassMemo
    , /*MAX(A.FK_VisaNo) AS FK_VisaNo, MAX(A.acpAutoPrePayFlag) AS acpAutoPrePayFlag
    ,*/ MAX(A.acpSubMemo) AS acpSubMemo, MAX(A.acpReadyFlag) AS acpReadyFlag
    , MAX(A.acpUserModifyDTime) AS acpUserModifyDTime, /*MAX(A.acpPayHour) AS acpPayHour
    , MAX(A.acpReturnDate) AS acpReturnDate, MAX(A.acpPrePayDate) AS acpPrePayDate
    ,*/ MAX(A.acpPrePayName) AS acpPrePayName
    ---- ↑↑ 底下欄位都重複
  FROM
(
    " + gCmd.CommandText + @"
) A
  LEFT JOIN codPlanCode P ON P.codCodeVer=A.acmYear AND A.acvPlanCode LIKE P.plnPlanCode + '%'
    AND P.plnLevel=3
  --LEFT JOIN codDepartName D ON D.dptCode=A.acpMarkUnitNo
    LEFT JOIN codDepartName D ON D.dptCode=A.acmWorkUnitNo
 WHERE 1 = 1
   AND (Type IN (SELECT DATA FROM dbo.fn_slip_str(@TypeMulti, ',')) OR @TypeMulti IS NULL)
 GROUP BY acmYear, acmNoTop, acmNo1, acpPayYear
 ORDER BY acmYear, acmNoTop, acmNo1, acpPayYear
";

            gCmd.CommandText = gSql;
            // Only this query refers to @TypeMulti, so only this method sets it.
            gCmd.SetParameter("TypeMulti",  pTypeMulti);
            // The Type filter sits in WHERE, so it drops detail rows before grouping. A case whose
            // types all fall outside the list returns no row, and a case with mixed types keeps
            // only the sums of the listed ones.
            DataTable dt = DBSQLTool.GetDBTable(ref gCmd);
            dt.TableName = gDbName;

            return dt;
        }
        /// <summary>
        /// GroupField is acvDesc alone, while grouping also uses the plan code's first letter. One
        /// description used under plan codes 'A10' and 'B20' therefore returns two rows with the
        /// same GroupField.
        /// </summary>
        public static DataTable SelectGen031Data(
            string pSELECT,     string pWHERE,      string pORDER,
            object pacmYear,    object pacmNo,      object pacpPayYear,     object pacpPayNo,   object pacpPayNoPrv,
            object pTypeMulti,  string pConnectionString)
        {
            // acvMoneyPer adds up acvShareRate, with NULL rates as 0, instead of dividing money by
            // a total. For example, rates 0.25 and 0.5 in one group give 0.75.
            gCmd = PayStage.SelectBaseCmd(
                    pSELECT,    pWHERE,         pORDER, 
                    pacmYear,   pacmNo,         pacpPayYear,    pacpPayNo,      pacpPayNoPrv,
                    pTypeMulti, pConnectionString);

            // One row per case, first letter of the plan code, and description. Details with a
            // NULL acvDesc form their own group.
            gSql = @"
SELECT
    acmYear, acmNoTop, acmNo1, acpPayYear
    , acvDesc AS GroupField
    , acvDesc
    , SUM(ISNULL(acvMoney, 0)) AS acvMoney
    , SUM(ISNULL(acvAdjustMoney, 0)) AS acvAdjustMoney
    --, (CASE WHEN ISNULL(MAX(acpMoney), 0)=0 THEN 0 ELSE SUM(ISNULL(acvMoney, 0))/MAX(acpMoney) END) AS acvMoneyPer
    --, (CASE WHEN ISNULL(MAX(acpMoney), 0)=0 THEN 0 ELSE CAST(SUM(ISNULL(acvMoney, 0)) AS DECIMAL)/CAST(MAX(acpMoney) AS DECIMAL) END) AS acvMoneyPer
    , SUM(ISNULL(acvShareRate, 0)) AS acvMoneyPer
    , (SELECT TOP 1 sysOrgName FROM basBaseData) AS AgentName
    , (SELECT acmWordNum FROM actMain WHERE acmYear=A.acmYear AND acmNo=A.acmNoTop) AS acmWordNum
    , (SELECT acmWordNum FROM actMain WHERE acmYear=A.acmYear AND acmNo=A.acmNoTop)
        + '-' + CAST(A.acmNo1 AS NVARCHAR)
        + '-' + CAST(ISNULL((SELECT TOP 1 acpPayNo FROM actPay
                         WHERE acmYear=A.acmYear AND acmNo=A.acmNoTop
                           AND acpPayYear=A.acpPayYear AND NULLIF(acpPayNoPrv, 0)=@acpPayNoPrv)
                , @acpPayNo) AS NVARCHAR) AS BarCode
    , COUNT(DISTINCT A.acvPlanCode) AS [計畫個數]
    , COUNT(DISTINCT CAST(A.acvOutlayYear AS NVARCHAR) + ':' + A.acvOutlayCode) AS [用途別個數]

    ---- ↓↓ 底下欄位都重複
    , MAX(A.acpProdVisaKind) AS acpProdVisaKind
    , MAX(A.acpEtcPayment) AS acpEtcPayment
    , MAX(A.acpEtcPayWordNum) AS acpEtcPayWordNum

    , MAX(A.acpPayMonth) AS acpPayMonth, MAX(A.acpPayDay) AS acpPayDay, /*MAX(A.acpPayKind) AS acpPayKind
    , MAX(A.acpBgtUnitNo) AS acpBgtUnitNo,*/ MAX(A.acpMarkDate) AS acpMarkDate, MAX(A.acpTeaCode) AS acpTeaCode
    , MAX(A.acpMarkUnitNo) AS acpMarkUnitNo, MAX(A.acpMarkUnitSubNo) AS acpMarkUnitSubNo
    , MAX(A.acpMarkUserNo) AS acpMarkUserNo, MAX(A.acpMoney) AS acpMoney, MAX(A.acpMemo) AS acpMemo
    , /*MAX(A.acpDtlMoney) AS acpDtlMoney,*/ MAX(A.acpPayCnt) AS acpPayCnt
    , MAX(A.acpGroupNo) AS acpGroupNo, MAX(A.acpCreateDTime) AS acpCreateDTime, MAX(A.acpCreateUser) AS acpCreateUser
    , MAX(A.acpModifyDTime) AS acpModifyDTime, MAX(A.acpModifyUser) AS acpModifyUser, MAX(A.acpPassFlag) AS acpPassFlag
    , MAX(A.acpPassDate) AS acpPassDate, MAX(A.acpPassMoney) AS acpPassMoney, MAX(A.acpPassBat) AS acpPassBat
    , MAX(A.acpPassMemo) AS acpPassMemo, MAX(A.acpPassDTime) AS acpPassDTime, MAX(A.acpPassUser) AS acpPassUser
    , /*MAX(A.acpBasePrice) AS acpBasePrice, MAX(A.acmNo1) AS acmNo1,*/ MAX(A.acpPayName) AS acpPayName
    , MAX(A.acmDate) AS acmDate, MAX(A.acpUnitPassFlag) AS acpUnitPassFlag, MAX(A.acpUnitPassDate) AS acpUnitPassDate
    , MAX(A.acpUnitPassDTime) AS acpUnitPassDTime, MAX(A.acpUnitPassUser) AS acpUnitPassUser
    , MAX(A.acpUnitPassMoney) AS acpUnitPassMoney, MAX(A.acpUnitPassMemo) AS acpUnitPassMemo
    , /*MAX(A.FK_VisaNo) AS FK_VisaNo, MAX(A.acpAutoPrePayFlag) AS acpAutoPrePayFlag
    ,*/ MAX(A.acpSubMemo) AS acpSubMemo, MAX(A.acpReadyFlag) AS acpReadyFlag
    , MAX(A.acpUserModifyDTime) AS acpUserModifyDTime, /*MAX(A.acpPayHour) AS acpPayHour
    , MAX(A.acpReturnDate) AS acpReturnDate, MAX(A.acpPrePayDate) AS acpPrePayDate
    ,*/ MAX(A.acpPrePayName) AS acpPrePayName
    ---- ↑↑ 底下欄位都重複
  FROM
(
    " + gCmd.CommandText + @"
) A
  LEFT JOIN codPlanCode P ON P.codCodeVer=A.acmYear AND A.acvPlanCode LIKE P.plnPlanCode + '%'
    AND P.plnLevel=3
 GROUP BY acmYear, acmNoTop, acmNo1, acpPayYear, SUBSTRING(A.acvPlanCode, 1, 1), acvDesc
 ORDER BY acmYear, acmNoTop, acmNo1, acpPayYear, SUBSTRING(A.acvPlanCode, 1, 1), acvDesc
";

            // Besides the columns the other grouped methods read, the base query must expose
            // acvDesc and acvShareRate.
            gCmd.CommandText = gSql;
            DataTable dt = DBSQLTool.GetDBTable(ref gCmd);
            dt.TableName = gDbName;

            // Rows are sorted by case, pay year, first letter, then description. In an ascending
            // SQL Server sort, NULL descriptions come before the others.
            return dt;
        }
        /// <summary>
        /// Returns detail-level rows: the lookup columns first, then every base column through A.*,
        /// so the result's columns follow whatever the base command selects. The ORDER BY names
        /// acvPlanCode and acvOutlayCode, so the base query must expose both besides the case keys.
        /// </summary>
        public static DataTable SelectGen03Data(
            string pSELECT, string pWHERE, string pORDER,
            object pacmYear, object pacmNo, object pacpPayYear, object pacpPayNo, object pacpPayNoPrv,
            object pTypeMulti, string pConnectionString)
        {
            gCmd = PayStage.SelectBaseCmd(
                    pSELECT, pWHERE, pORDER,
                    pacmYear, pacmNo, pacpPayYear, pacpPayNo, pacpPayNoPrv,
                    pTypeMulti, pConnectionString);

            // No grouping: one output row per base detail row, carrying all base columns.
            // GroupField is a constant, so the report treats the whole result as one group.
            gSql = @"
SELECT
    '' AS GroupField
    , (SELECT TOP 1 sysOrgName FROM basBaseData) AS AgentName
    , (SELECT acmWordNum FROM actMain WHERE acmYear=A.acmYear AND acmNo=A.acmNoTop) AS acmWordNum
    , (SELECT acmWordNum FROM actMain WHERE acmYear=A.acmYear AND acmNo=A.acmNoTop)
        + '-' + CAST(A.acmNo1 AS NVARCHAR)
        + '-' + CAST(ISNULL((SELECT TOP 1 acpPayNo FROM actPay
                         WHERE acmYear=A.acmYear AND acmNo=A.acmNoTop
                           AND acpPayYear=A.acpPayYear AND NULLIF(acpPayNoPrv, 0)=@acpPayNoPrv)
                , @acpPayNo) AS NVARCHAR) AS BarCode
    , A.*
  FROM
(
    " + gCmd.CommandText + @"
) A
 ORDER BY acmYear, acmNoTop, acmNo1, acvPlanCode, acvOutlayCode
";

            // There is no GROUP BY and no aggregate here, so base values, NULLs included, reach
            // the table exactly as the base query returns them.
            gCmd.CommandText = gSql;
            DataTable dt = DBSQLTool.GetDBTable(ref gCmd);
            dt.TableName = gDbName;

            // The AgentName, acmWordNum and BarCode subqueries are evaluated for each detail row,
            // so every detail of one case repeats the same three values.
            return dt;
        }
        /// <summary>
        /// Summarises money by outlay code for each pay date and numbers the rows. Sn comes from
        /// ROW_NUMBER ordered by acvOutlayCode alone, so rows sharing a code but differing in date
        /// or case get consecutive numbers in no fixed order among themselves. The query has no
        /// outer ORDER BY.
        /// </summary>
        public static DataTable SelectGen11Data(
            string pSELECT,     string pWHERE,      string pORDER,
            object pacmYear,    object pacmNo,      object pacpPayYear,     object pacpPayNo,   object pacpPayNoPrv,
            object pTypeMulti,  string pConnectionString)
        {
            // sum(acvMoney) has no ISNULL, so a group whose acvMoney values are all NULL reports
            // NULL where the other methods report 0. The base query must also expose
            // oulOutlayName, acpPayMonth and acpPayDay.
            gCmd = PayStage.SelectBaseCmd(
                    pSELECT,    pWHERE,         pORDER, 
                    pacmYear,   pacmNo,         pacpPayYear,    pacpPayNo,      pacpPayNoPrv,
                    pTypeMulti, pConnectionString);

            // One row per outlay code and name, per case, per pay year and per pay date. The same
            // outlay code paid on two dates gives two rows.
            gSql = @"
SELECT ROW_NUMBER() over(order by TB.acvOutlayCode) Sn, TB.acvOutlayCode,TB.oulOutlayName,sum(acvMoney) as acvMoney,acmYear,acpPayMonth,acpPayDay,
    (
        SELECT acmWordNum FROM actMain WHERE acmYear=TB.acmYear AND acmNo=TB.acmNoTop)
            + '-' + CAST(TB.acmNo1 AS NVARCHAR)
            + '-' + CAST(ISNULL((
                SELECT TOP 1 acpPayNo 
                FROM actPay
                WHERE acmYear=TB.acmYear AND acmNo=TB.acmNoTop AND acpPayYear=TB.acpPayYear AND NULLIF(acpPayNoPrv, 0)=@acpPayNoPrv
            ), @acpPayNo) AS NVARCHAR
    ) AS BarCode
FROM
(
    " + gCmd.CommandText + @"
) TB
Group by acvOutlayCode, oulOutlayName ,acmYear,acmNoTop,acpPayYear,acpPayMonth,acpPayDay,acmNo1
";

            // As in the other methods, the base parameters carry over and feed @acpPayNo and
            // @acpPayNoPrv in the BarCode expression.
            gCmd.CommandText = gSql;
            // acmNoTop, acmNo1 and acpPayYear sit in the GROUP BY because BarCode reads them
            // directly. Of those three, the query returns only acmNo1's effect through BarCode,
            // while acmYear appears as a column.
            DataTable dt = DBSQLTool.GetDBTable(ref gCmd);
            dt.TableName = gDbName;

            // For example, one case with outlay code '21' paid on two days and code '30' paid on
            // one day gives three rows: Sn 1 and 2 for '21' and Sn 3 for '30'.
            return dt;
        }
    }
}
