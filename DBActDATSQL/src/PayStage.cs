/*
 * Builds and runs a parameterized SQL Server query that returns the detail rows of one
 * payment-settlement stage, each tagged with Type '1' 預支, '2' 實支 or '3' 轉正. SelectBaseSQL holds
 * the fixed query text and hands it to MyLibrary.DataBaseExt.SelectExtension together with the
 * caller's SELECT, WHERE and ORDER fragments. SelectBaseCmd wraps that text in a SqlCommand,
 * attaches a connection when one is given, and binds the six parameters. SelectBaseData runs that
 * command through MyDBTools.DBSQLTool.GetDBTable and names the resulting table. The SQL text and
 * the latest command live in per-thread static fields that every call overwrites.
 */
namespace DB.Act.DAT.SQL
{
    /// <summary>
    /// act.核銷階段的所有明細資料，依 預付、實支、轉正 做分類
    /// </summary>
    public class PayStage
    {
        /// <summary>
        /// Per-thread holder for the query text. SelectBaseSQL assigns it on every call before
        /// reading it, so threads never see each other's text and the initializer value is never
        /// relied on.
        /// </summary>
        [System.ThreadStatic]
        private static string gSql = "";
        /// <summary>
        /// Per-thread slot for the most recent command. Each SelectBaseCmd call replaces it, while
        /// a reference already returned to a caller stays usable.
        /// </summary>
        [System.ThreadStatic]
        private static System.Data.SqlClient.SqlCommand gCmd = null;
        /// <summary>
        /// Evaluates to "PayStage" and becomes the returned DataTable's TableName.
        /// </summary>
        private static string gDbName = typeof(PayStage).Name;
        private static string SelectBaseSQL(string pSELECT, string pWHERE, string pORDER)
        {
            // The plan name and outlay name fall back to the raw codes when no code row matches
            // acvOutlayYear. Each 業務計畫 column concatenates, with '##' after each item, every
            // level>1 plan code or name that is a prefix of the row's plan code. If @acpPayNoPrv >
            // 0, the acpPayNo test is dropped and acpPayNoPrv must equal it. Otherwise a non-zero
            // @acpPayNo must match and acpPayNoPrv must be NULL or 0. When both are 0 or NULL,
            // every pay number is kept. For example, @acpPayNo=3 with @acpPayNoPrv=NULL keeps pay
            // 3 without merged rows.
            gSql = @"
--#region ↓↓ 核銷階段的所有明細資料，依 預付、實支、轉正 做分類 ↓↓ ------------------------------------------------------------------------------------------------
--DECLARE @acmYear AS INT
--DECLARE @acmNo AS INT
--DECLARE @acpPayYear AS INT
--DECLARE @acpPayNo AS INT
--DECLARE @acpPayNoPrv AS INT
--DECLARE @TypeMulti nvarchar(3)

--SET @acmYear=105
--SET @acmNo=155
--SET @acpPayYear=105
--SET @acpPayNo=3
--SET @acpPayNoPrv=2
--SET @TypeMulti=N'2,'

----------------------------------------------------------------------------------------------------------------------------------------
/*
    1. acpPayNoPrv 有值的資料（合併報支），有可能含有兩個以上的 acpPayNo，所以此種資料不可以用 acpPayNo 取資料
        用其含有的 acpPayNo 取出的資料，為沒資料
    2. @acpPayNoPrv 若有值，將 @acpPayNo 設為 0
*/
SELECT TOP 100 PERCENT
    A.*
    , ISNULL(P.plnPlanName, A.acvPlanCode) AS plnPlanName
    , A.acvOutlayCode + ' ' + ISNULL(O.oulOutlayName, A.acvOutlayCode) AS oulOutlayName
    , (SELECT acmWorkUnitNo FROM actMain WHERE acmYear=A.acmYear AND acmNo=A.acmNo) AS acmWorkUnitNo
	, (SELECT plnPlanCode + '##' FROM codPlanCode
		WHERE codCodeVer = A.acvOutlayYear
			AND ISNULL(P.plnPlanCode, A.acvPlanCode) LIKE plnPlanCode + '%'
			AND plnLevel > 1
		FOR XML PATH('')
	) AS 業務計畫代碼
	, (SELECT plnPlanName + '##' FROM codPlanCode
		WHERE codCodeVer = A.acvOutlayYear
			AND ISNULL(P.plnPlanCode, A.acvPlanCode) LIKE plnPlanCode + '%'
			AND plnLevel > 1
		FOR XML PATH('')
	) AS 業務計畫名稱
  FROM
(
--#region 1：預支
SELECT
    '1' AS [Type], '預支' AS [TypeName]
    , P.acmYear, ISNULL(PV.acmNoPrv, PV.acmNo) AS acmNoTop, P.acpPayYear,
    --, P.acmYear, ISNULL(PV.acmNoPrv, PV.acmNo) AS acmNo, P.acpPayYear,
    P.acpPayNo, P.acpPayNoPrv, acvNo, PV.acmNo1, acvNo1, acmNo2, acvNo2,
    acvSubNo
    , 0 AS acpPayNo1, 0 AS acvSubNo1, PV.acmNo, PV.acmNoPrv
    , ISNULL(acpProdVisaKind, '0') AS acpProdVisaKind
    , ISNULL(acpEtcPayment, '0') AS acpEtcPayment, acpEtcPayWordNum
    , acpPrePayName, acvShareRate

    ---- ↓↓ 底下欄位都重複
    , acpPayMonth, acpPayDay, /*acpPayKind, acpBgtUnitNo,*/ acpMarkDate,
    acpTeaCode, acpMarkUnitNo, acpMarkUnitSubNo, acpMarkUserNo, acpMoney,
    acpMemo, /*acpDtlMoney,*/ acpPayCnt, acpGroupNo,
    acpCreateDTime, acpCreateUser, acpModifyDTime, acpModifyUser,
    ISNULL(acpPassFlag, '0') AS acpPassFlag,
    acpPassDate, acpPassMoney, acpPassBat, acpPassMemo, acpPassDTime,
    acpPassUser, /*acpBasePrice, P.acmNo1,*/ acpPayName, acmDate,
    ISNULL(acpUnitPassFlag, '0') AS acpUnitPassFlag,
    acpUnitPassDate, acpUnitPassDTime, acpUnitPassUser, acpUnitPassMoney,
    acpUnitPassMemo, /*P.FK_VisaNo, acpAutoPrePayFlag,*/ acpSubMemo,
    ISNULL(acpReadyFlag, '0') AS acpReadyFlag, acpUserModifyDTime,
    /*acpPayHour, acpReturnDate, acpPrePayDate,*/
    acvPlanCode, acvOutlayYear, acvOutlayCode,
    acvBgtSourceCode, acvAccKind, acvBizCode, ISNULL(acvPrePayFlag, '0') AS acvPrePayFlag,
    acvVisaMoney,
    acvMoney, /*acvDateMemo,*/ acvMemo, acvFinalKind, acvFinalDate, acvAdjustMoney,
    acvTranID, acvTranBNo, acvTranDTime, acvTranUser, acvExchNo, acvPassMoney,
    acvPassAdjustMoney, inspect, /*PV.FK_VisaNo, FK_DetailNo,*/ acvBgtDepCode,
    /*acvAccPayFlag, acvAccPayDate,*/ acvPlanCateCode, acvCostKind, acvPlanCodePN,
    acvOutlayCodePN, /*acvNextYearFlag,*/ acvPrePayKind, acvDesc,
    acvMixPayGrpNo
    ---- ↑↑ 底下欄位都重複
FROM dbo.actPay P
JOIN dbo.actPayVisa PV ON PV.acmYear = P.acmYear AND ISNULL(PV.acmNoPrv, PV.acmNo
    ) = P.acmNo AND PV.acpPayYear = P.acpPayYear AND PV.acpPayNo = P.acpPayNo
WHERE 1 = 1
    AND ISNULL(PV.acvPrePayFlag, '0') = '1'
--    AND P.acmYear=@acmYear
--    AND ISNULL(PV.acmNoPrv, PV.acmNo)=@acmNo
--    AND P.acpPayYear=@acpPayYear
--    AND (PV.acpPayNo=@acpPayNo OR NULLIF(@acpPayNo, 0) IS NULL)
--    AND (ISNULL(PV.acpPayNoPrv, 0)=ISNULL(@acpPayNoPrv, 0)
--        OR (CASE WHEN ISNULL(@acpPayNoPrv, 0)=0 AND ISNULL(@acpPayNo, 0)=0 THEN NULLIF(@acpPayNoPrv, 0) ELSE 1 END ) IS NULL)
--#endregion

UNION

--#region 2：實支
SELECT
    '2' AS [Type], '實支' AS [TypeName]
    , P.acmYear, ISNULL(PV.acmNoPrv, PV.acmNo) AS acmNoTop, P.acpPayYear,
    --, P.acmYear, ISNULL(PV.acmNoPrv, PV.acmNo) AS acmNo, P.acpPayYear,
    P.acpPayNo, P.acpPayNoPrv, acvNo, PV.acmNo1, acvNo1, acmNo2, acvNo2,
    acvSubNo
    , 0 AS acpPayNo1, 0 AS acvSubNo1, PV.acmNo, PV.acmNoPrv
    , ISNULL(acpProdVisaKind, '0') AS acpProdVisaKind
    , ISNULL(acpEtcPayment, '0') AS acpEtcPayment, acpEtcPayWordNum
    , acpPrePayName, acvShareRate

    ---- ↓↓ 底下欄位都重複
    , acpPayMonth, acpPayDay, /*acpPayKind, acpBgtUnitNo,*/ acpMarkDate,
    acpTeaCode, acpMarkUnitNo, acpMarkUnitSubNo, acpMarkUserNo, acpMoney,
    acpMemo, /*acpDtlMoney,*/ acpPayCnt, acpGroupNo,
    acpCreateDTime, acpCreateUser, acpModifyDTime, acpModifyUser,
    ISNULL(acpPassFlag, '0') AS acpPassFlag,
    acpPassDate, acpPassMoney, acpPassBat, acpPassMemo, acpPassDTime,
    acpPassUser, /*acpBasePrice, P.acmNo1,*/ acpPayName, acmDate,
    ISNULL(acpUnitPassFlag, '0') AS acpUnitPassFlag,
    acpUnitPassDate, acpUnitPassDTime, acpUnitPassUser, acpUnitPassMoney,
    acpUnitPassMemo, /*P.FK_VisaNo, acpAutoPrePayFlag,*/ acpSubMemo,
    ISNULL(acpReadyFlag, '0') AS acpReadyFlag, acpUserModifyDTime,
    /*acpPayHour, acpReturnDate, acpPrePayDate,*/
    acvPlanCode, acvOutlayYear, acvOutlayCode,
    acvBgtSourceCode, acvAccKind, acvBizCode, ISNULL(acvPrePayFlag, '0') AS acvPrePayFlag,
    acvVisaMoney,
    acvMoney, /*acvDateMemo,*/ acvMemo, acvFinalKind, acvFinalDate, acvAdjustMoney,
    acvTranID, acvTranBNo, acvTranDTime, acvTranUser, acvExchNo, acvPassMoney,
    acvPassAdjustMoney, inspect, /*PV.FK_VisaNo, FK_DetailNo,*/ acvBgtDepCode,
    /*acvAccPayFlag, acvAccPayDate,*/ acvPlanCateCode, acvCostKind, acvPlanCodePN,
    acvOutlayCodePN, /*acvNextYearFlag,*/ acvPrePayKind, acvDesc,
    acvMixPayGrpNo
    ---- ↑↑ 底下欄位都重複
FROM dbo.actPay P
JOIN dbo.actPayVisa PV ON PV.acmYear = P.acmYear AND ISNULL(PV.acmNoPrv, PV.acmNo
    ) = P.acmNo AND PV.acpPayYear = P.acpPayYear AND PV.acpPayNo = P.acpPayNo
WHERE 1 = 1
    AND ISNULL(PV.acvPrePayFlag, '0') = '0'
--    AND P.acmYear=@acmYear
--    AND ISNULL(PV.acmNoPrv, PV.acmNo)=@acmNo
--    AND P.acpPayYear=@acpPayYear
--    AND (PV.acpPayNo=@acpPayNo OR NULLIF(@acpPayNo, 0) IS NULL)
--    AND (ISNULL(PV.acpPayNoPrv, 0)=ISNULL(@acpPayNoPrv, 0)
--        OR (CASE WHEN ISNULL(@acpPayNoPrv, 0)=0 AND ISNULL(@acpPayNo, 0)=0 THEN NULLIF(@acpPayNoPrv, 0) ELSE 1 END ) IS NULL)
--#endregion

UNION

--#region 3：轉正
SELECT
    '3' AS [Type], '轉正' AS [TypeName]
    , P.acmYear, ISNULL(PV.acmNoPrv, PV.acmNo) AS acmNoTop,   ISNULL(P.acpPayYear1,P.acpPayYear) as acpPayYear, --P.acpPayYear      '2017.01.05 修正104年預撥結轉到105年才轉正     
    --, P.acmYear, ISNULL(PV.acmNoPrv, PV.acmNo) AS acmNo, P.acpPayYear,
    P.acpPayNo, P.acpPayNoPrv, acvNo, PV.acmNo1, acvNo1, acmNo2, acvNo2,
    acvSubNo
    , P.acpPayNo1, acvSubNo1, PV.acmNo, PV.acmNoPrv
    , ISNULL(acpProdVisaKind, '0') AS acpProdVisaKind
    , ISNULL(acpEtcPayment, '0') AS acpEtcPayment, acpEtcPayWordNum
    , '' AS acpPrePayName, 0 AS acvShareRate

    ---- ↓↓ 底下欄位都重複
    , acpPayMonth, acpPayDay, /*acpPayKind, acpBgtUnitNo,*/ acpMarkDate,
    acpTeaCode, acpMarkUnitNo, acpMarkUnitSubNo, acpMarkUserNo, acpMoney,
    acpMemo, /*acpDtlMoney,*/ acpPayCnt, acpGroupNo,
    acpCreateDTime, acpCreateUser, acpModifyDTime, acpModifyUser,
    ISNULL(acpPassFlag, '0') AS acpPassFlag,
    acpPassDate, acpPassMoney, acpPassBat, acpPassMemo, acpPassDTime,
    acpPassUser, /*acpBasePrice, P.acmNo1,*/ acpPayName, acmDate,
    ISNULL(acpUnitPassFlag, '0') AS acpUnitPassFlag,
    acpUnitPassDate, acpUnitPassDTime, acpUnitPassUser, acpUnitPassMoney,
    acpUnitPassMemo, /*P.FK_VisaNo, acpAutoPrePayFlag,*/ acpSubMemo,
    ISNULL(acpReadyFlag, '0') AS acpReadyFlag, acpUserModifyDTime,
    /*acpPayHour, acpReturnDate, acpPrePayDate,*/
    acvPlanCode, acvOutlayYear, acvOutlayCode,
    acvBgtSourceCode, acvAccKind, acvBizCode, ISNULL(acvPrePayFlag, '0') AS acvPrePayFlag,
    acvVisaMoney,
    acvMoney, /*acvDateMemo,*/ acvMemo, acvFinalKind, acvFinalDate, acvAdjustMoney,
    acvTranID, acvTranBNo, acvTranDTime, acvTranUser, acvExchNo, acvPassMoney,
    acvPassAdjustMoney, inspect, /*PV.FK_VisaNo, FK_DetailNo,*/ acvBgtDepCode,
    /*acvAccPayFlag, acvAccPayDate,*/ acvPlanCateCode, acvCostKind, acvPlanCodePN,
    acvOutlayCodePN, /*acvNextYearFlag,*/ acvPrePayKind, acvDesc,
    acvMixPayGrpNo
    ---- ↑↑ 底下欄位都重複
FROM dbo.actPay1 P
JOIN dbo.actPayVisa1 PV ON PV.acmYear = P.acmYear AND ISNULL(PV.acmNoPrv, PV.acmNo
    ) = P.acmNo AND PV.acpPayYear = P.acpPayYear AND PV.acpPayNo = P.acpPayNo AND
    PV.acpPayNo1 = P.acpPayNo1
--WHERE 1 = 1
--    AND P.acmYear=@acmYear
--    AND ISNULL(PV.acmNoPrv, PV.acmNo)=@acmNo
--    AND P.acpPayYear=@acpPayYear
--    AND (PV.acpPayNo=@acpPayNo OR NULLIF(@acpPayNo, 0) IS NULL)
--    AND (ISNULL(PV.acpPayNoPrv, 0)=ISNULL(@acpPayNoPrv, 0)
--        OR (CASE WHEN ISNULL(@acpPayNoPrv, 0)=0 AND ISNULL(@acpPayNo, 0)=0 THEN NULLIF(@acpPayNoPrv, 0) ELSE 1 END ) IS NULL)
--#endregion

--ORDER BY P.acmYear, ISNULL(PV.acmNoPrv, PV.acmNo), P.acpPayYear,
--    P.acpPayNo, P.acpPayNoPrv, acvNo, PV.acmNo1, acvNo1, acmNo2, acvNo2,
--    acvSubNo
--    , acpPayNo1, acvSubNo1
) A
  LEFT JOIN codPlanCode P ON P.codCodeVer=A.acvOutlayYear AND P.plnPlanCode=A.acvPlanCode
  LEFT JOIN codOutlayCode O ON O.codCodeVer=A.acvOutlayYear AND O.oulOutlayCode=A.acvOutlayCode
 WHERE 1 = 1
    AND acmYear=@acmYear
    AND acmNoTop=@acmNo
    AND acpPayYear=@acpPayYear
    --AND (acpPayNo=@acpPayNo OR NULLIF(@acpPayNo, 0) IS NULL)
    -- 2013.09.24：Edit：@acpPayNoPrv 若有值，將 @acpPayNo 設為 0
    AND (acpPayNo=(CASE WHEN ISNULL(@acpPayNoPrv, 0)>0 THEN 0 ELSE @acpPayNo END) OR NULLIF((CASE WHEN ISNULL(@acpPayNoPrv, 0)>0 THEN 0 ELSE @acpPayNo END), 0) IS NULL)
    AND (ISNULL(acpPayNoPrv, 0)=ISNULL(@acpPayNoPrv, 0)
        OR (CASE WHEN ISNULL(@acpPayNoPrv, 0)=0 AND ISNULL(@acpPayNo, 0)=0 THEN NULLIF(@acpPayNoPrv, 0) ELSE 1 END ) IS NULL)
    AND (A.[Type] IN (SELECT DATA FROM dbo.fn_slip_str(@TypeMulti, ',')) OR @TypeMulti IS NULL)
ORDER BY acmYear, acmNoTop, acpPayYear,
    acpPayNo, acpPayNoPrv, acvNo, acmNo1, acvNo1, acmNo2, acvNo2,
    acvSubNo
    , acpPayNo1, acvSubNo1
--#endregion ↑↑ ---------------------------------------------------------------------------------------------------------
";

            // SelectExtension receives the full query, including its fixed WHERE and ORDER BY,
            // plus the caller's fragments; its return value is what becomes CommandText.
            return MyLibrary.DataBaseExt.SelectExtension(gSql, pSELECT, pWHERE, pORDER);
        }
        /// <summary>
        /// 取得『SELECT指令(SqlCommand)』
        /// SqlCommand.Connection 預設為 null，須預先設定其值。
        /// </summary>
        /// <param name="pSELECT">想要取出的欄位名稱（SELECT 後面的字）</param>
        /// <param name="pWHERE">想要指定的查詢條件條（WHERE 後面的字）</param>
        /// <param name="pORDER">排序方式（ORDER BY 後面的字）</param>
        public static System.Data.SqlClient.SqlCommand SelectBaseCmd(string pSELECT, string pWHERE, string pORDER
            , object pacmYear, object pacmNo, object pacpPayYear, object pacpPayNo, object pacpPayNoPrv, object pTypeMulti
            , string pConnectionString)
        {
            // A new command each call, stored in the thread-static field and returned to the
            // caller.
            gCmd = new System.Data.SqlClient.SqlCommand();
            // A null or empty connection string leaves Connection null, so the caller must assign
            // one before executing.
            if (string.IsNullOrEmpty(pConnectionString) == false)
            {
                // The connection is only constructed here; this method neither opens nor disposes
                // it, so the caller owns it along with the command.
                gCmd.Connection = new System.Data.SqlClient.SqlConnection(pConnectionString);
            }
            // Text comes from SelectBaseSQL first, so the caller's fragments are already built in
            // before parameters are attached.
            gCmd.CommandText = SelectBaseSQL(pSELECT, pWHERE, pORDER);
            // These names match the @acmYear, @acmNo and @acpPayYear placeholders. All three are
            // compared with plain equality, so a value that reaches SQL as NULL matches no row.
            MyLibrary.DataBaseExt.SetParameter(gCmd, "acmYear", pacmYear);
            MyLibrary.DataBaseExt.SetParameter(gCmd, "acmNo", pacmNo);
            MyLibrary.DataBaseExt.SetParameter(gCmd, "acpPayYear", pacpPayYear);
            // @acpPayNo and @acpPayNoPrv work as a pair. The query treats 0 and NULL alike, and a
            // positive @acpPayNoPrv makes @acpPayNo irrelevant.
            MyLibrary.DataBaseExt.SetParameter(gCmd, "acpPayNo", pacpPayNo);
            MyLibrary.DataBaseExt.SetParameter(gCmd, "acpPayNoPrv", pacpPayNoPrv);
            // @TypeMulti is passed to dbo.fn_slip_str with ',' and Type must appear in the DATA
            // column it returns. A NULL @TypeMulti keeps all three types.
            MyLibrary.DataBaseExt.SetParameter(gCmd, "TypeMulti", pTypeMulti);
            // The same object now held in gCmd; a later call on this thread replaces the field but
            // not this reference.
            return gCmd;
        }
        /// <summary>
        /// 取得『資料表(DataTable)』
        /// </summary>
        /// <param name="pSELECT">想要取出的欄位名稱（SELECT 後面的字）</param>
        /// <param name="pWHERE">想要指定的查詢條件條（WHERE 後面的字）</param>
        /// <param name="pORDER">排序方式（ORDER BY 後面的字）</param>
        public static System.Data.DataTable SelectBaseData(string pSELECT, string pWHERE, string pORDER
            , object pacmYear, object pacmNo, object pacpPayYear, object pacpPayNo, object pacpPayNoPrv, object pTypeMulti
            , string pConnectionString)
        {
            // Builds the command through SelectBaseCmd, so the text and parameters are identical
            // to what that method returns. With an empty connection string, the command reaches
            // GetDBTable without a connection.
            gCmd = SelectBaseCmd(pSELECT, pWHERE, pORDER, pacmYear, pacmNo, pacpPayYear, pacpPayNo, pacpPayNoPrv, pTypeMulti, pConnectionString);
            // Passed by ref, so GetDBTable may replace the command held in gCmd.
            System.Data.DataTable dt = MyDBTools.DBSQLTool.GetDBTable(ref gCmd);
            // Names the table after the class, so every result from this method carries the same
            // TableName.
            dt.TableName = gDbName;
            return dt;
        }
    }
}
