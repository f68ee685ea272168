-- The SQL functions (dbo.fn_*) that the parts' SQL calls, in T-SQL, written from their callers.
-- Loaded by the SQL Server stand-in after schema.sql.
USE Budget
GO
-- The departments a user may work with under one power (010 BasicDataDT.GetActPowerDepDT): the
-- user's department and the departments under it, while one of the user's groups holds the power
-- (a function number of sysGroupData); @DepCode narrows them to one branch, @Date to the
-- departments in use on that day.
CREATE FUNCTION dbo.fn_GetActPowerDepDT (@UsrNo int, @PowerNo int, @DepCode varchar(20) = NULL, @Date datetime = NULL)
RETURNS TABLE
AS
RETURN (
    SELECT D.dptCode, D.dptName, D.dptLevel
    FROM sysBaseUser U
    JOIN codDepartName D ON D.dptCode LIKE U.depCode + '%'
    WHERE U.PK_usrNo = @UsrNo
      AND EXISTS (SELECT 1 FROM sysUserPower P JOIN sysGroupData G ON G.PK_grpNo = P.PK_grpNo
                  WHERE P.PK_usrNo = @UsrNo AND G.PK_MnuNo = @PowerNo)
      AND (@DepCode IS NULL OR D.dptCode LIKE @DepCode + '%')
      AND (@Date IS NULL OR (ISNULL(D.dptCreateDate, '') <= @Date
                             AND (ISNULL(D.dptStopFlag, '') <> '1' OR D.dptStopDate > @Date)))
)
GO
-- A Gregorian date as the ROC date "yyy/MM/dd" (year - 1911, three digits), as the application's
-- own WDateToCDate gives it; e.g. 2024-03-05 gives 113/03/05. NULL stays NULL.
CREATE FUNCTION dbo.WDateToCDate (@parDate datetime)
RETURNS varchar(10)
AS
BEGIN
    RETURN RIGHT('000' + CONVERT(varchar(4), YEAR(@parDate) - 1911), 3) + '/'
        + RIGHT('0' + CONVERT(varchar(2), MONTH(@parDate)), 2) + '/'
        + RIGHT('0' + CONVERT(varchar(2), DAY(@parDate)), 2)
END
GO
-- The payment lines (actPay with its actPayVisa lines) of the case whose word number is
-- @acmWordNum, narrowed by sub-case numbers and pay year and number where they are given (a
-- parameter left at its default, NULL, keeps every value).
CREATE FUNCTION dbo.fn_GetActSourPayDT (@acmWordNum varchar(200), @acmNo1 int = NULL, @acmNo2 int = NULL, @acpPayYear int = NULL, @acpPayNo int = NULL)
RETURNS TABLE
AS
RETURN
SELECT M.acmYear, M.acmNo, M.acmWordNum, PV.acmNo1, PV.acmNo2, P.acpPayYear, P.acpPayNo, P.acpPayNoPrv
    , PV.acvNo, PV.acvSubNo, PV.acvPlanCode, PV.acvOutlayYear, PV.acvOutlayCode, PV.acvPrePayFlag, PV.acvMoney
    , P.acpMoney, P.acpPayName, P.acpMemo
  FROM actMain M
  JOIN actPay P ON P.acmYear = M.acmYear AND P.acmNo = M.acmNo
  JOIN actPayVisa PV ON PV.acmYear = P.acmYear AND ISNULL(PV.acmNoPrv, PV.acmNo) = P.acmNo
       AND PV.acpPayYear = P.acpPayYear AND PV.acpPayNo = P.acpPayNo
 WHERE M.acmWordNum = @acmWordNum
   AND (PV.acmNo1 = @acmNo1 OR @acmNo1 IS NULL)
   AND (PV.acmNo2 = @acmNo2 OR @acmNo2 IS NULL)
   AND (P.acpPayYear = @acpPayYear OR @acpPayYear IS NULL)
   AND (P.acpPayNo = @acpPayNo OR @acpPayNo IS NULL)
GO
-- The memo of each travel-plan approval (actPlanApproval) of year @acmYear with code
-- @plnTrlAppCode (NULL keeps every value), worded as the plan report words an approval: the
-- representative member (codTrlMember, ctmDelegateFlag '1') + '赴' + country + city + approval name.
CREATE FUNCTION dbo.fn_GetTrlPlanAppNameDT (@acmYear int = NULL, @plnTrlAppCode int = NULL)
RETURNS TABLE
AS
RETURN
SELECT A.acmYear, A.plnTrlAppCode
    , ISNULL(M.ctmUserName, '') + N'赴' + ISNULL(A.appTrlCountry, '') + ISNULL(A.appTrlCity, '') + ISNULL(A.plnTrlAppName, '') AS plnTrlAppMemo
  FROM actPlanApproval A
  LEFT JOIN codTrlMember M ON M.acmYear = A.acmYear AND M.plnTrlAppCode = A.plnTrlAppCode AND M.ctmDelegateFlag = '1'
 WHERE (A.acmYear = @acmYear OR @acmYear IS NULL)
   AND (A.plnTrlAppCode = CONVERT(varchar(200), @plnTrlAppCode) OR @plnTrlAppCode IS NULL)
GO
-- Whether the spending on travel-plan approvals goes over their budget. The year is @acmYear, else
-- the code version @codCodeVer. The budget is the sum of the bgtTrlBudget lines of that year for
-- the trip plan @plnTrlPlanCode and the approval @plnTrlAppCode; the spending is the money of the
-- cases (actMain) drawn on those approvals, plus @parMoney (an amount about to be drawn). A NULL
-- plan or approval keeps every value. Gives a message with both sums when the spending is over the
-- budget, else ''.
CREATE FUNCTION dbo.fn_GetTrlPlanAppOverCheckBudget (@codCodeVer int, @plnTrlPlanCode varchar(200), @acmYear int = NULL, @plnTrlAppCode int = NULL, @parMoney money)
RETURNS nvarchar(400)
AS
BEGIN
    DECLARE @year int, @budget money, @used money
    SET @year = ISNULL(@acmYear, @codCodeVer)
    SELECT @budget = ISNULL(SUM(B.bgtMoney), 0)
      FROM bgtTrlBudget B
     WHERE B.bgtYear = @year
       AND (B.bgtTrlPlanCode = @plnTrlPlanCode OR @plnTrlPlanCode IS NULL)
       AND (B.bgtTrlAppCode = CONVERT(varchar(200), @plnTrlAppCode) OR @plnTrlAppCode IS NULL)
    SELECT @used = ISNULL(SUM(M.acmMoney), 0) + ISNULL(@parMoney, 0)
      FROM actMain M
     WHERE M.acmYear = @year
       AND M.acmTrlAppCode IS NOT NULL
       AND (M.acmTrlAppCode = CONVERT(varchar(200), @plnTrlAppCode) OR @plnTrlAppCode IS NULL)
       AND (@plnTrlPlanCode IS NULL OR M.acmTrlAppCode IN (SELECT A.plnTrlAppCode FROM actPlanApproval A
                                                            WHERE A.acmYear = @year AND A.plnTrlPlanCode = @plnTrlPlanCode))
    IF @used > @budget
        RETURN N'出國計畫已動支 ' + CONVERT(varchar(30), @used) + N' 元，超過預算 ' + CONVERT(varchar(30), @budget) + N' 元'
    RETURN ''
END
GO
-- The budget of travel-plan approvals (056 TrlCodeMaintain01, "original budget + transfers"): the
-- sum of the bgtTrlBudget lines of kind 3 (original budget) and 4 (transfer) of trip plan
-- @plnTrlPlanCode and approval @plnTrlAppCode (NULL keeps every value) whose outlay year (the
-- budget year where none is set) is @codCodeVer, else @acmYear, plus @parMoney.
CREATE FUNCTION dbo.fn_GetTrlPlanAppBudgetDTSum (@acmYear int = NULL, @plnTrlAppCode int = NULL, @codCodeVer int = NULL, @plnTrlPlanCode varchar(200) = NULL, @parMoney money = 0)
RETURNS money
AS
BEGIN
    DECLARE @year int, @budget money
    SET @year = ISNULL(@codCodeVer, @acmYear)
    SELECT @budget = ISNULL(SUM(B.bgtMoney), 0) + ISNULL(@parMoney, 0)
      FROM bgtTrlBudget B
     WHERE B.bgtKind IN ('3', '4')
       AND ISNULL(B.bgtOutlayYear, B.bgtYear) = @year
       AND (B.bgtTrlPlanCode = @plnTrlPlanCode OR @plnTrlPlanCode IS NULL)
       AND (B.bgtTrlAppCode = CONVERT(varchar(200), @plnTrlAppCode) OR @plnTrlAppCode IS NULL)
    RETURN @budget
END
GO
-- The money drawn on travel-plan approvals (056 TrlCodeMaintain01, "countersigned"): the sum of
-- the cases (actMain) of year @acmYear drawn on the approvals (actPlanApproval) of that year with
-- code @plnTrlAppCode, code version @codCodeVer (the year where none is set) and trip plan
-- @plnTrlPlanCode, plus @parMoney (an amount about to be drawn). A NULL argument keeps every value.
CREATE FUNCTION dbo.fn_GetTrlPlanAppPayDTSum (@acmYear int = NULL, @plnTrlAppCode int = NULL, @codCodeVer int = NULL, @plnTrlPlanCode varchar(200) = NULL, @parMoney money = 0)
RETURNS money
AS
BEGIN
    DECLARE @used money
    SELECT @used = ISNULL(SUM(M.acmMoney), 0) + ISNULL(@parMoney, 0)
      FROM actMain M
      JOIN actPlanApproval A ON A.acmYear = M.acmYear AND A.plnTrlAppCode = M.acmTrlAppCode
     WHERE (M.acmYear = @acmYear OR @acmYear IS NULL)
       AND (A.plnTrlAppCode = CONVERT(varchar(200), @plnTrlAppCode) OR @plnTrlAppCode IS NULL)
       AND (ISNULL(A.codCodeVer, A.acmYear) = @codCodeVer OR @codCodeVer IS NULL)
       AND (A.plnTrlPlanCode = @plnTrlPlanCode OR @plnTrlPlanCode IS NULL)
    RETURN @used
END
GO
-- The pieces of @str between the separators @sep, numbered from 1 in sno; an empty last piece (a
-- trailing separator) is left out, and a NULL string gives no rows.
CREATE FUNCTION dbo.fn_slip_str (@str nvarchar(4000), @sep nvarchar(10))
RETURNS @t TABLE (sno int, DATA nvarchar(4000))
AS
BEGIN
    DECLARE @sno int, @i int
    SET @sno = 0
    SET @i = CHARINDEX(@sep, @str)
    WHILE @i > 0
    BEGIN
        SET @sno = @sno + 1
        INSERT INTO @t (sno, DATA) VALUES (@sno, LEFT(@str, @i - 1))
        SET @str = SUBSTRING(@str, @i + LEN(@sep), 4000)
        SET @i = CHARINDEX(@sep, @str)
    END
    IF LEN(@str) > 0
    BEGIN
        SET @sno = @sno + 1
        INSERT INTO @t (sno, DATA) VALUES (@sno, @str)
    END
    RETURN
END
GO
-- The trip days of one payment for the travel-expense sheet (027 ReportTrl): the first and the last
-- day of the detail rows of its trips as ROC dates, e.g. 113/03/05~113/03/07, or the one day when
-- they are the same. The payment is matched on its previous pay number when one is set.
CREATE FUNCTION dbo.fn_GetFullTrlDateForGen01Rpt (@acmYear smallint, @acmNo int, @acpPayYear smallint, @acpPayNo smallint)
RETURNS nvarchar(100)
AS
BEGIN
    DECLARE @sDate datetime, @eDate datetime
    SELECT @sDate = MIN(T.acdTrlDate), @eDate = MAX(ISNULL(T.acdTrlEDate, T.acdTrlDate))
      FROM actPayTrl P
      JOIN actPayDtlTrl T ON T.acmYear = P.acmYear AND T.acpTrlNo = P.acpTrlNo AND T.acmTrlNo = P.acmTrlNo
     WHERE P.acmYear = @acmYear AND P.acmNo = @acmNo AND P.acpPayYear = @acpPayYear
       AND ISNULL(P.acpPayNoPrv, P.acpPayNo) = @acpPayNo
    IF @sDate = @eDate
        RETURN dbo.WDateToCDate(@sDate)
    RETURN dbo.WDateToCDate(@sDate) + '~' + dbo.WDateToCDate(@eDate)
END
GO
-- The plan's name for the voucher (027 ReportTrl): in the code version of @Year, its parent's name
-- and its own joined by '－', as the code lists give full names, or its own name at the top level.
CREATE FUNCTION dbo.fn_GetFullPlanNameForGen01Rpt (@Year smallint, @PlanCode varchar(200))
RETURNS nvarchar(800)
AS
BEGIN
    DECLARE @Name nvarchar(800)
    SELECT TOP 1 @Name = CASE WHEN C.plnPlanCode IS NULL THEN A.plnPlanName ELSE C.plnPlanName + N'－' + A.plnPlanName END
      FROM codPlanCode A
      LEFT JOIN codPlanCode C ON A.codCodeVer = C.codCodeVer AND A.plnPlanCode LIKE C.plnPlanCode + '_%' AND A.plnLevel = C.plnLevel + 1
     WHERE A.codCodeVer = @Year AND A.plnPlanCode = @PlanCode
    RETURN @Name
END
GO
-- The outlay's name for the voucher (027 ReportTrl): in the code version of @Year, its parent's
-- name and its own joined by '－', or its own name at the top level.
CREATE FUNCTION dbo.fn_GetFullOulNameForGen01Rpt (@Year smallint, @OutlayCode varchar(200))
RETURNS nvarchar(800)
AS
BEGIN
    DECLARE @Name nvarchar(800)
    SELECT TOP 1 @Name = CASE WHEN C.oulOutlayCode IS NULL THEN A.oulOutlayName ELSE C.oulOutlayName + N'－' + A.oulOutlayName END
      FROM codOutlayCode A
      LEFT JOIN codOutlayCode C ON A.codCodeVer = C.codCodeVer AND A.oulOutlayCode LIKE C.oulOutlayCode + '_%' AND A.oulLevel = C.oulLevel + 1
     WHERE A.codCodeVer = @Year AND A.oulOutlayCode = @OutlayCode
    RETURN @Name
END
GO
-- An amount in capital numerals as a voucher writes it, in whole units with 元整: 12305 gives
-- 壹萬貳仟參佰零伍元整, 101000 gives 壹拾萬壹仟元整, 100001000 gives 壹億零壹仟元整, 0 gives 零元整.
CREATE FUNCTION dbo.f_num_chn (@num money)
RETURNS nvarchar(100)
AS
BEGIN
    DECLARE @s varchar(20), @r nvarchar(100), @i int, @len int, @d int, @p int, @zero int, @grp int
    SET @s = CONVERT(varchar(20), CONVERT(bigint, ROUND(@num, 0)))
    SET @len = LEN(@s)
    SET @r = N''
    SET @zero = 0
    SET @grp = 0
    SET @i = 1
    WHILE @i <= @len
    BEGIN
        SET @d = CONVERT(int, SUBSTRING(@s, @i, 1))
        SET @p = @len - @i
        IF @d = 0
            SET @zero = 1
        ELSE
        BEGIN
            IF @zero = 1
                SET @r = @r + N'零'
            SET @r = @r + SUBSTRING(N'壹貳參肆伍陸柒捌玖', @d, 1)
                + CASE @p % 4 WHEN 1 THEN N'拾' WHEN 2 THEN N'佰' WHEN 3 THEN N'仟' ELSE N'' END
            SET @zero = 0
            SET @grp = 1
        END
        IF @p % 4 = 0 AND @p > 0
        BEGIN
            IF @grp = 1
            BEGIN
                SET @r = @r + CASE @p / 4 WHEN 1 THEN N'萬' WHEN 2 THEN N'億' ELSE N'兆' END
                SET @zero = 0
            END
            SET @grp = 0
        END
        SET @i = @i + 1
    END
    IF @r = N''
        SET @r = N'零'
    RETURN @r + N'元整'
END
GO
-- One digit of an amount in whole units for the digit cells of a voucher: @pos 1 is the units
-- digit, 2 the tens, and so on; '' where the amount has no digit at @pos (12305, 3 gives '3',
-- 12305, 6 gives '').
CREATE FUNCTION dbo.fn_GetMoneySingleDigital (@num money, @pos int)
RETURNS varchar(1)
AS
BEGIN
    DECLARE @s varchar(20)
    SET @s = CONVERT(varchar(20), CONVERT(bigint, ROUND(@num, 0)))
    IF @pos > LEN(@s)
        RETURN ''
    RETURN SUBSTRING(@s, LEN(@s) - @pos + 1, 1)
END
GO
-- The first ('S') or last ('E') day of the budget month that holds @Date ('yyyy/m/01') of the
-- budget year @Year (Gregorian, as text); the budget reports bound bgtMonth.bgtmMonth by its month
-- (044 GetBudgetSQL). E.g. '2024', '2024/2/01', 'E' gives 2024-02-29.
CREATE FUNCTION dbo.fn_GetBudgetDate (@Year varchar(10), @Date varchar(20), @Kind varchar(1))
RETURNS datetime
AS
BEGIN
    DECLARE @d datetime
    SET @d = CONVERT(datetime, @Date)
    IF @Kind = 'E'
        RETURN DATEADD(dd, -1, DATEADD(mm, 1, @d))
    RETURN @d
END
GO
-- The code ('code') or the name (any other @Kind) of the plan at level @Level above (or at) the plan
-- @PlanCode in the code version of @Year: the plan of that level whose code begins @PlanCode.
CREATE FUNCTION dbo.fn_GetLevelPlan (@Year smallint, @PlanCode varchar(200), @Kind varchar(10), @Level int)
RETURNS nvarchar(400)
AS
BEGIN
    DECLARE @r nvarchar(400)
    SELECT TOP 1 @r = CASE WHEN @Kind = 'code' THEN plnPlanCode ELSE plnPlanName END
      FROM codPlanCode
     WHERE codCodeVer = @Year AND @PlanCode LIKE plnPlanCode + '%' AND plnLevel = @Level
    RETURN @r
END
GO
-- A number of 0 to 99 (as text) in Chinese numerals, as plan headings number their items: 1 gives
-- 一, 10 gives 十, 12 gives 十二, 20 gives 二十, 0 gives 零; text that is no such number is given back.
CREATE FUNCTION dbo.fn_NumToCNum (@Num varchar(10))
RETURNS nvarchar(20)
AS
BEGIN
    DECLARE @n int, @d nvarchar(10)
    SET @d = N'零一二三四五六七八九'
    IF ISNUMERIC(@Num) = 0 OR LEN(@Num) > 2 OR @Num LIKE '%[^0-9]%'
        RETURN @Num
    SET @n = CONVERT(int, @Num)
    IF @n < 10
        RETURN SUBSTRING(@d, @n + 1, 1)
    RETURN CASE WHEN @n / 10 = 1 THEN N'' ELSE SUBSTRING(@d, @n / 10 + 1, 1) END + N'十'
        + CASE WHEN @n % 10 = 0 THEN N'' ELSE SUBSTRING(@d, @n % 10 + 1, 1) END
END
GO
-- A date given as text (e.g. 2024/03/05, as CONVERT(varchar, d, 111) writes it) as the ROC date
-- 113/03/05; '' or NULL gives ''.
CREATE FUNCTION dbo.fn_GetDateStr (@Date varchar(30))
RETURNS varchar(10)
AS
BEGIN
    IF ISNULL(@Date, '') = ''
        RETURN ''
    RETURN dbo.WDateToCDate(CONVERT(datetime, @Date))
END
GO
-- The decided grant items of year @cysalinYear whose decision's pass flag is @cysalinPassFlag ('1'
-- passed): the case (word number, name, marker), the decision (date, pass time, unit, worker), the
-- item (payee with its role, city and area, outlay, amounts, contract, host, case kind, inspect
-- kind) and its plan: the decided plan (else the applied one) in the code version of its outlay
-- year, with the business (level 2), work (level 3) and branch (level 4) plans above it; the
-- branch plan's name numbered by the last character of its code (e.g. 2.研究).
CREATE FUNCTION dbo.fn_GetCysalinDecideDT (@cysalinYear smallint, @cysalinPassFlag varchar(1) = '1')
RETURNS TABLE
AS
RETURN
SELECT X.*
    , dbo.fn_GetLevelPlan(X.cysalinOutlayYear, X.plnPlanCode, 'code', 2) AS 業務計畫代碼
    , dbo.fn_GetLevelPlan(X.cysalinOutlayYear, X.plnPlanCode, 'name', 2) AS 業務計畫名稱
    , dbo.fn_GetLevelPlan(X.cysalinOutlayYear, X.plnPlanCode, 'code', 3) AS 工作計畫代碼
    , dbo.fn_GetLevelPlan(X.cysalinOutlayYear, X.plnPlanCode, 'name', 3) AS 工作計畫名稱
    , dbo.fn_GetLevelPlan(X.cysalinOutlayYear, X.plnPlanCode, 'code', 4) AS 分支計畫代碼
    , dbo.fn_GetLevelPlan(X.cysalinOutlayYear, X.plnPlanCode, 'name', 4) AS 分支計畫名稱
    , RIGHT(dbo.fn_GetLevelPlan(X.cysalinOutlayYear, X.plnPlanCode, 'code', 4), 1) + '.'
        + dbo.fn_GetLevelPlan(X.cysalinOutlayYear, X.plnPlanCode, 'name', 4) AS 有編號的分支計畫名稱
  FROM (
    SELECT A.cysalinApplyWordNum, DD.cysalinYear, DD.cysalinApplyNo, DD.cysalinApplySeq, DD.cysalinDecideNo, DD.cysalinDecideSeq
        , DD.briraViaNo, ISNULL(BV.briraViaName, DD.briraViaName) AS briraViaName, BV.briraViaRoleNo, BR.briraViaRoleName
        , C.cysalinCityName, CA.cysalinCityAreaName
        , COALESCE(DD.cysalinPlanCode, AD.cysalinPlanCode, A.cysalinPlanCode) AS plnPlanCode, PC.plnPlanName
        , DD.cysalinOutlayYear, DD.cysalinBgtYear, OC.oulOutlayCode, OC.oulOutlayName, DD.cysalinCaseKind, DD.inspect
        , A.cysalinTrustSubsidyName, A.cysalinMarkUserNo, DD.cysalinMemo
        , D.cysalinWorkUnitNo AS dptCode, DN.dptName, D.cysalinWorkUserNo, D.cysalinPassDTime, D.cysalinDecideDate
        , DD.cysalinMoney, DD.cysalinContractMoney, DD.cysalinContractDTime, DD.cysalinHostName
      FROM cysalinDecideDtl DD
      JOIN cysalinDecide D ON D.cysalinYear = DD.cysalinYear AND D.cysalinApplyNo = DD.cysalinApplyNo AND D.cysalinDecideNo = DD.cysalinDecideNo
      JOIN cysalinApply A ON A.cysalinYear = DD.cysalinYear AND A.cysalinApplyNo = DD.cysalinApplyNo
      LEFT JOIN cysalinApplyDtl AD ON AD.cysalinYear = DD.cysalinYear AND AD.cysalinApplyNo = DD.cysalinApplyNo AND AD.cysalinApplySeq = DD.cysalinApplySeq
      LEFT JOIN briraVia BV ON BV.briraViaNo = DD.briraViaNo
      LEFT JOIN briraViaRole BR ON BR.briraViaRoleNo = BV.briraViaRoleNo
      LEFT JOIN cysalinCity C ON C.cysalinCityID = BV.cysalinCityID
      LEFT JOIN cysalinCityArea CA ON CA.cysalinCityID = BV.cysalinCityID AND CA.cysalinCityAreaNo = BV.cysalinCityAreaNo
      LEFT JOIN codPlanCode PC ON PC.codCodeVer = DD.cysalinOutlayYear AND PC.plnPlanCode = COALESCE(DD.cysalinPlanCode, AD.cysalinPlanCode, A.cysalinPlanCode)
      LEFT JOIN codOutlayCode OC ON OC.codCodeVer = DD.cysalinOutlayYear AND OC.oulOutlayCode = DD.cysalinOutlayCode
      LEFT JOIN codDepartName DN ON DN.dptCode = D.cysalinWorkUnitNo
     WHERE DD.cysalinYear = @cysalinYear AND ISNULL(D.cysalinPassFlag, '0') = @cysalinPassFlag
  ) X
GO
-- The payments (write-offs) of the grant items of year @cysalinYear whose pass flag is
-- @cysalinPassFlag, one row a payment line: the amount written off (cysalinMoney), the parts of it
-- that offset an estimate (cysalinEstimateMoney) and a prepayment (cysalinPreMoney), the cash paid,
-- and the expense it adds (cysalinFee: the amount less the estimate it offsets, which was counted
-- when estimated); with the payment's mark and pass times and its vouchers.
CREATE FUNCTION dbo.fn_GetCysalinPayDT (@cysalinYear smallint, @cysalinPassFlag varchar(1) = '1')
RETURNS TABLE
AS
RETURN
SELECT PD.cysalinYear, PD.cysalinApplyNo, PD.cysalinApplySeq, PD.cysalinDecideNo, PD.cysalinDecideSeq, PD.cysalinPayYear, PD.cysalinPayNo
    , DD.cysalinOutlayYear, DD.cysalinOutlayCode, DD.cysalinBgtYear, DD.cysalinCaseKind, DD.briraViaNo, DD.briraViaName
    , ISNULL(PD.cysalinMoney, 0) AS cysalinMoney, ISNULL(PD.cysalinEstimateMoney, 0) AS cysalinEstimateMoney
    , ISNULL(PD.cysalinMoney, 0) - ISNULL(PD.cysalinEstimateMoney, 0) AS cysalinFee
    , ISNULL(PD.cysalinPreMoney, 0) AS cysalinPreMoney, ISNULL(PD.cysalinCash, 0) AS cysalinCash
    , P.cysalinMarkDate, P.cysalinPassDTime, PD.cysalinExchNo, PD.cysalinExchPassDate, PD.cysalinExchPassDate1
  FROM cysalinPayDtl PD
  JOIN cysalinPay P ON P.cysalinYear = PD.cysalinYear AND P.cysalinApplyNo = PD.cysalinApplyNo AND P.cysalinDecideNo = PD.cysalinDecideNo
       AND P.cysalinPayYear = PD.cysalinPayYear AND P.cysalinPayNo = PD.cysalinPayNo
  JOIN cysalinDecideDtl DD ON DD.cysalinYear = PD.cysalinYear AND DD.cysalinApplyNo = PD.cysalinApplyNo AND DD.cysalinApplySeq = PD.cysalinApplySeq
       AND DD.cysalinDecideNo = PD.cysalinDecideNo AND DD.cysalinDecideSeq = PD.cysalinDecideSeq
 WHERE PD.cysalinYear = @cysalinYear AND ISNULL(P.cysalinPassFlag, '0') = @cysalinPassFlag
GO
-- The prepayments of the grant items of year @cysalinYear whose pass flag is @cysalinPassFlag, one
-- row a prepayment line (預撥金額合計), with the prepayment's mark time and its voucher.
CREATE FUNCTION dbo.fn_GetCysalinPrePayDT (@cysalinYear smallint, @cysalinPassFlag varchar(1) = '1')
RETURNS TABLE
AS
RETURN
SELECT PD.cysalinYear, PD.cysalinApplyNo, PD.cysalinApplySeq, PD.cysalinDecideNo, PD.cysalinDecideSeq, PD.cysalinPrePayYear, PD.cysalinPrePayNo
    , DD.cysalinOutlayYear, DD.cysalinOutlayCode, DD.cysalinBgtYear, DD.cysalinCaseKind, DD.briraViaNo, DD.briraViaName
    , ISNULL(PD.cysalinMoney, 0) AS 預撥金額合計, P.cysalinMarkDate, PD.cysalinExchNo, PD.cysalinExchPassDate
  FROM cysalinPrePayDtl PD
  JOIN cysalinPrePay P ON P.cysalinYear = PD.cysalinYear AND P.cysalinApplyNo = PD.cysalinApplyNo AND P.cysalinDecideNo = PD.cysalinDecideNo
       AND P.cysalinPrePayYear = PD.cysalinPrePayYear AND P.cysalinPrePayNo = PD.cysalinPrePayNo
  JOIN cysalinDecideDtl DD ON DD.cysalinYear = PD.cysalinYear AND DD.cysalinApplyNo = PD.cysalinApplyNo AND DD.cysalinApplySeq = PD.cysalinApplySeq
       AND DD.cysalinDecideNo = PD.cysalinDecideNo AND DD.cysalinDecideSeq = PD.cysalinDecideSeq
 WHERE PD.cysalinYear = @cysalinYear AND ISNULL(P.cysalinPassFlag, '0') = @cysalinPassFlag
GO
-- The refunds (cysalinReceipt) of money paid out on the payments of year @cysalinYear whose pass
-- flag is @cysalinPassFlag: the receipts that name a payment.
CREATE FUNCTION dbo.fn_GetCysalinReceiptForPayDT (@cysalinYear smallint, @cysalinPassFlag varchar(1) = '1')
RETURNS TABLE
AS
RETURN
SELECT R.cysalinYear, R.cysalinApplyNo, R.cysalinApplySeq, R.cysalinDecideNo, R.cysalinDecideSeq, R.cysalinPayYear, R.cysalinPayNo
    , DD.cysalinOutlayYear, DD.cysalinOutlayCode AS oulOutlayCode, DD.cysalinBgtYear, DD.cysalinCaseKind, DD.briraViaNo, DD.briraViaName
    , ISNULL(R.cysalinReceiveMoney, 0) AS cysalinReceiveMoney, R.cysalinReceiveDate, R.cysalinExchPassDate
  FROM cysalinReceipt R
  JOIN cysalinPay P ON P.cysalinYear = R.cysalinYear AND P.cysalinApplyNo = R.cysalinApplyNo AND P.cysalinDecideNo = R.cysalinDecideNo
       AND P.cysalinPayYear = R.cysalinPayYear AND P.cysalinPayNo = R.cysalinPayNo
  JOIN cysalinDecideDtl DD ON DD.cysalinYear = R.cysalinYear AND DD.cysalinApplyNo = R.cysalinApplyNo AND DD.cysalinApplySeq = R.cysalinApplySeq
       AND DD.cysalinDecideNo = R.cysalinDecideNo AND DD.cysalinDecideSeq = R.cysalinDecideSeq
 WHERE R.cysalinYear = @cysalinYear AND ISNULL(P.cysalinPassFlag, '0') = @cysalinPassFlag
GO
-- The refunds (cysalinReceipt) of prepaid money left over, on the prepayments of year @cysalinYear
-- whose pass flag is @cysalinPassFlag: the receipts that name a prepayment.
CREATE FUNCTION dbo.fn_GetCysalinReceiptForPrePayDT (@cysalinYear smallint, @cysalinPassFlag varchar(1) = '1')
RETURNS TABLE
AS
RETURN
SELECT R.cysalinYear, R.cysalinApplyNo, R.cysalinApplySeq, R.cysalinDecideNo, R.cysalinDecideSeq, R.cysalinPrePayYear, R.cysalinPrePayNo
    , DD.cysalinOutlayYear, DD.cysalinOutlayCode AS oulOutlayCode, DD.cysalinBgtYear, DD.cysalinCaseKind, DD.briraViaNo, DD.briraViaName
    , ISNULL(R.cysalinReceiveMoney, 0) AS cysalinReceiveMoney, R.cysalinReceiveDate, R.cysalinExchPassDate
  FROM cysalinReceipt R
  JOIN cysalinPrePay P ON P.cysalinYear = R.cysalinYear AND P.cysalinApplyNo = R.cysalinApplyNo AND P.cysalinDecideNo = R.cysalinDecideNo
       AND P.cysalinPrePayYear = R.cysalinPrePayYear AND P.cysalinPrePayNo = R.cysalinPrePayNo
  JOIN cysalinDecideDtl DD ON DD.cysalinYear = R.cysalinYear AND DD.cysalinApplyNo = R.cysalinApplyNo AND DD.cysalinApplySeq = R.cysalinApplySeq
       AND DD.cysalinDecideNo = R.cysalinDecideNo AND DD.cysalinDecideSeq = R.cysalinDecideSeq
 WHERE R.cysalinYear = @cysalinYear AND ISNULL(P.cysalinPassFlag, '0') = @cysalinPassFlag
GO
-- The estimates (accrued expenses, 估列金額) of the grant items of year @cysalinYear whose pass
-- flag is @cysalinPassFlag, of the estimate period @cysalinEstimateType ('0' mid-year, '1' year
-- end; NULL both), with their dates and vouchers.
CREATE FUNCTION dbo.fn_GetCysalinEstimateDT (@cysalinYear smallint, @cysalinEstimateType nvarchar(2) = NULL, @cysalinPassFlag varchar(1) = '1')
RETURNS TABLE
AS
RETURN
SELECT E.cysalinYear, E.cysalinApplyNo, E.cysalinApplySeq, E.cysalinDecideNo, E.cysalinDecideSeq, E.cysalinEstimateNo, E.cysalinEstimateType
    , DD.cysalinOutlayYear, DD.cysalinOutlayCode, DD.cysalinBgtYear, DD.cysalinCaseKind, DD.briraViaNo, DD.briraViaName
    , ISNULL(E.cysalinEstimateMoney, 0) AS 估列金額, E.cysalinEstimateDate, E.cysalinPassDTime, E.cysalinExchNo, E.cysalinExchPassDate
  FROM cysalinEstimate E
  JOIN cysalinDecideDtl DD ON DD.cysalinYear = E.cysalinYear AND DD.cysalinApplyNo = E.cysalinApplyNo AND DD.cysalinApplySeq = E.cysalinApplySeq
       AND DD.cysalinDecideNo = E.cysalinDecideNo AND DD.cysalinDecideSeq = E.cysalinDecideSeq
 WHERE E.cysalinYear = @cysalinYear AND ISNULL(E.cysalinPassFlag, '0') = @cysalinPassFlag
   AND (E.cysalinEstimateType = @cysalinEstimateType OR @cysalinEstimateType IS NULL)
GO
-- The write-backs of overestimates (估列高估沖銷) on the estimates that fn_GetCysalinEstimateDT gives
-- for the same year, period and pass flag; the write-back's own date and its voucher's pass date
-- (tran_F_PassDate).
CREATE FUNCTION dbo.fn_GetCysalinEstimateOverAgainstDT (@cysalinYear smallint, @cysalinEstimateType nvarchar(2) = NULL, @cysalinPassFlag varchar(1) = '1')
RETURNS TABLE
AS
RETURN
SELECT O.cysalinYear, O.cysalinApplyNo, O.cysalinApplySeq, O.cysalinDecideNo, O.cysalinDecideSeq, O.cysalinEstimateNo
    , E.cysalinOutlayYear, E.cysalinOutlayCode, E.cysalinBgtYear, E.cysalinCaseKind, E.briraViaNo, E.briraViaName
    , ISNULL(O.cysalinEstiOverAgainstMoney, 0) AS cysalinEstiOverAgainstMoney, O.cysalinEstiOverAgainstDate, O.cysalinExchPassDate AS tran_F_PassDate
  FROM cysalinEstiOverAgainst O
  JOIN dbo.fn_GetCysalinEstimateDT(@cysalinYear, @cysalinEstimateType, @cysalinPassFlag) E
       ON E.cysalinYear = O.cysalinYear AND E.cysalinApplyNo = O.cysalinApplyNo AND E.cysalinApplySeq = O.cysalinApplySeq
       AND E.cysalinDecideNo = O.cysalinDecideNo AND E.cysalinDecideSeq = O.cysalinDecideSeq AND E.cysalinEstimateNo = O.cysalinEstimateNo
 WHERE ISNULL(O.cysalinPassFlag, '0') = @cysalinPassFlag
GO
-- The decided grant items (fn_GetCysalinDecideDT) that have an estimate of the period
-- @cysalinEstimateType (fn_GetCysalinEstimateDT).
CREATE FUNCTION dbo.fn_GetCysalinDecideJoinEstimateDT (@cysalinYear smallint, @cysalinEstimateType nvarchar(2) = NULL, @cysalinPassFlag varchar(1) = '1')
RETURNS TABLE
AS
RETURN
SELECT GTD.*
  FROM dbo.fn_GetCysalinDecideDT(@cysalinYear, @cysalinPassFlag) GTD
 WHERE EXISTS (SELECT 1 FROM dbo.fn_GetCysalinEstimateDT(@cysalinYear, @cysalinEstimateType, @cysalinPassFlag) E
                WHERE E.cysalinYear = GTD.cysalinYear AND E.cysalinApplyNo = GTD.cysalinApplyNo AND E.cysalinApplySeq = GTD.cysalinApplySeq
                  AND E.cysalinDecideNo = GTD.cysalinDecideNo AND E.cysalinDecideSeq = GTD.cysalinDecideSeq)
GO
-- The money movements of each grant item of year @cysalinYear, summed: expense (費用), refunds of
-- payments (核銷繳回金額) and of prepayments (預撥繳回金額) and both (繳回金額), estimates (估列金額),
-- the estimates offset by payments (估列沖銷金額) or written back as overestimated (估列高估沖銷金額),
-- prepayments (預撥金額), the prepayments offset by payments (預撥沖銷金額) and the cash paid (付現);
-- of passed records only. A movement counts on its voucher's pass date when @isExchNo is '1' (then
-- only movements with a voucher count), else on its own date (the payment's or prepayment's mark
-- date, the receipt, estimate or write-back date). The sums take the movements up to @EDate (NULL:
-- open); the period's prepayments, cash and refunds (期間預撥金額, 期間付現, 期間繳回金額) those from
-- @SDate on (NULL: open) as well; 日期 is the latest movement's date, 繳回日期 the latest refund's.
-- The items are narrowed to the outlay year @cysalinOutlayYear, the plans under @PlanCode, the
-- outlay codes under @OutlayCode and the case kind @CaseKind (NULL keeps all); @cysalinIsAudit
-- other than '1' leaves out the items whose inspection is audited (cysalinAuditFlag '1').
CREATE FUNCTION dbo.fn_GetMixDT (@cysalinYear smallint, @cysalinOutlayYear smallint, @PlanCode varchar(200), @OutlayCode varchar(200)
    , @SDate datetime, @EDate datetime, @CaseKind varchar(1), @isExchNo varchar(1), @cysalinIsAudit varchar(1))
RETURNS TABLE
AS
RETURN
SELECT DD.cysalinYear, DD.cysalinApplyNo, DD.cysalinApplySeq, DD.cysalinDecideNo, DD.cysalinDecideSeq
    , DD.cysalinOutlayYear, COALESCE(DD.cysalinPlanCode, AD.cysalinPlanCode, A.cysalinPlanCode) AS cysalinPlanCode, DD.cysalinOutlayCode
    , DD.briraViaNo, DD.briraViaName
    , SUM(M.費用) AS 費用, SUM(M.核銷繳回金額) AS 核銷繳回金額, SUM(M.預撥繳回金額) AS 預撥繳回金額
    , SUM(M.核銷繳回金額 + M.預撥繳回金額) AS 繳回金額
    , SUM(M.估列金額) AS 估列金額, SUM(M.估列沖銷金額) AS 估列沖銷金額, SUM(M.估列高估沖銷金額) AS 估列高估沖銷金額
    , SUM(M.預撥金額) AS 預撥金額, SUM(M.預撥沖銷金額) AS 預撥沖銷金額, SUM(M.付現) AS 付現
    , SUM(CASE WHEN M.日期 >= @SDate OR @SDate IS NULL THEN M.預撥金額 ELSE 0 END) AS 期間預撥金額
    , SUM(CASE WHEN M.日期 >= @SDate OR @SDate IS NULL THEN M.付現 ELSE 0 END) AS 期間付現
    , SUM(CASE WHEN M.日期 >= @SDate OR @SDate IS NULL THEN M.核銷繳回金額 + M.預撥繳回金額 ELSE 0 END) AS 期間繳回金額
    , MAX(M.日期) AS 日期
    , MAX(CASE WHEN M.核銷繳回金額 + M.預撥繳回金額 <> 0 THEN M.日期 END) AS 繳回日期
  FROM (
        SELECT cysalinYear, cysalinApplyNo, cysalinApplySeq, cysalinDecideNo, cysalinDecideSeq
            , cysalinFee AS 費用, 0 AS 核銷繳回金額, 0 AS 預撥繳回金額, 0 AS 估列金額, cysalinEstimateMoney AS 估列沖銷金額
            , 0 AS 估列高估沖銷金額, 0 AS 預撥金額, cysalinPreMoney AS 預撥沖銷金額, cysalinCash AS 付現
            , CASE WHEN @isExchNo = '1' THEN cysalinExchPassDate ELSE cysalinMarkDate END AS 日期
          FROM dbo.fn_GetCysalinPayDT(@cysalinYear, '1')
        UNION ALL
        SELECT cysalinYear, cysalinApplyNo, cysalinApplySeq, cysalinDecideNo, cysalinDecideSeq
            , 0, cysalinReceiveMoney, 0, 0, 0, 0, 0, 0, 0
            , CASE WHEN @isExchNo = '1' THEN cysalinExchPassDate ELSE cysalinReceiveDate END
          FROM dbo.fn_GetCysalinReceiptForPayDT(@cysalinYear, '1')
        UNION ALL
        SELECT cysalinYear, cysalinApplyNo, cysalinApplySeq, cysalinDecideNo, cysalinDecideSeq
            , 0, 0, cysalinReceiveMoney, 0, 0, 0, 0, 0, 0
            , CASE WHEN @isExchNo = '1' THEN cysalinExchPassDate ELSE cysalinReceiveDate END
          FROM dbo.fn_GetCysalinReceiptForPrePayDT(@cysalinYear, '1')
        UNION ALL
        SELECT cysalinYear, cysalinApplyNo, cysalinApplySeq, cysalinDecideNo, cysalinDecideSeq
            , 0, 0, 0, 估列金額, 0, 0, 0, 0, 0
            , CASE WHEN @isExchNo = '1' THEN cysalinExchPassDate ELSE cysalinEstimateDate END
          FROM dbo.fn_GetCysalinEstimateDT(@cysalinYear, NULL, '1')
        UNION ALL
        SELECT cysalinYear, cysalinApplyNo, cysalinApplySeq, cysalinDecideNo, cysalinDecideSeq
            , 0, 0, 0, 0, 0, cysalinEstiOverAgainstMoney, 0, 0, 0
            , CASE WHEN @isExchNo = '1' THEN tran_F_PassDate ELSE cysalinEstiOverAgainstDate END
          FROM dbo.fn_GetCysalinEstimateOverAgainstDT(@cysalinYear, NULL, '1')
        UNION ALL
        SELECT cysalinYear, cysalinApplyNo, cysalinApplySeq, cysalinDecideNo, cysalinDecideSeq
            , 0, 0, 0, 0, 0, 0, 預撥金額合計, 0, 0
            , CASE WHEN @isExchNo = '1' THEN cysalinExchPassDate ELSE cysalinMarkDate END
          FROM dbo.fn_GetCysalinPrePayDT(@cysalinYear, '1')
       ) M
  JOIN cysalinDecideDtl DD ON DD.cysalinYear = M.cysalinYear AND DD.cysalinApplyNo = M.cysalinApplyNo AND DD.cysalinApplySeq = M.cysalinApplySeq
       AND DD.cysalinDecideNo = M.cysalinDecideNo AND DD.cysalinDecideSeq = M.cysalinDecideSeq
  JOIN cysalinApply A ON A.cysalinYear = DD.cysalinYear AND A.cysalinApplyNo = DD.cysalinApplyNo
  LEFT JOIN cysalinApplyDtl AD ON AD.cysalinYear = DD.cysalinYear AND AD.cysalinApplyNo = DD.cysalinApplyNo AND AD.cysalinApplySeq = DD.cysalinApplySeq
  LEFT JOIN cysalinInspect I ON I.cysalinYear = DD.cysalinYear AND I.cysalinApplyNo = DD.cysalinApplyNo AND I.cysalinApplySeq = DD.cysalinApplySeq
       AND I.cysalinDecideNo = DD.cysalinDecideNo AND I.cysalinDecideSeq = DD.cysalinDecideSeq
 WHERE M.日期 IS NOT NULL AND (M.日期 <= @EDate OR @EDate IS NULL)
   AND (DD.cysalinOutlayYear = @cysalinOutlayYear OR @cysalinOutlayYear IS NULL)
   AND (COALESCE(DD.cysalinPlanCode, AD.cysalinPlanCode, A.cysalinPlanCode) LIKE @PlanCode + '%' OR @PlanCode IS NULL)
   AND (DD.cysalinOutlayCode LIKE @OutlayCode + '%' OR @OutlayCode IS NULL)
   AND (DD.cysalinCaseKind = @CaseKind OR @CaseKind IS NULL)
   AND (@cysalinIsAudit = '1' OR ISNULL(I.cysalinAuditFlag, '') <> '1')
 GROUP BY DD.cysalinYear, DD.cysalinApplyNo, DD.cysalinApplySeq, DD.cysalinDecideNo, DD.cysalinDecideSeq
    , DD.cysalinOutlayYear, COALESCE(DD.cysalinPlanCode, AD.cysalinPlanCode, A.cysalinPlanCode), DD.cysalinOutlayCode, DD.briraViaNo, DD.briraViaName
GO
-- The vouchers of each grant item that fn_GetMixDT gives for the same arguments (its case kind
-- left open; @PassFlag as its @isExchNo): the dates (ROC yyy/MM/dd, cysalinMarkDate) and numbers
-- (cysalinExchNo) of the vouchers of its passed prepayments and payments dated (as fn_GetMixDT
-- dates them) from @SDate to @EDate, and the numbers of the vouchers of the payments that offset a
-- prepayment (沖轉, cysalinExchNo1); each list in date order, every entry followed by ','; NULL
-- when there is none.
CREATE FUNCTION dbo.fn_GetVoucherMergeDT (@cysalinYear smallint, @cysalinOutlayYear smallint, @PlanCode varchar(200), @OutlayCode varchar(200)
    , @SDate datetime, @EDate datetime, @PassFlag varchar(1), @cysalinIsAudit varchar(1))
RETURNS @Exch TABLE (cysalinYear smallint, cysalinApplyNo int, cysalinApplySeq int, cysalinDecideNo int, cysalinDecideSeq smallint
    , cysalinOutlayYear smallint, cysalinPlanCode varchar(30), cysalinOutlayCode nvarchar(30), briraViaNo varchar(30), briraViaName nvarchar(50)
    , cysalinMarkDate varchar(500), cysalinExchNo varchar(500), cysalinExchNo1 varchar(500))
AS
BEGIN
    DECLARE @V TABLE (cysalinYear smallint, cysalinApplyNo int, cysalinApplySeq smallint, cysalinDecideNo int, cysalinDecideSeq smallint
        , cysalinExchNo int, 沖轉 int, 日期 datetime)
    INSERT INTO @V
    SELECT cysalinYear, cysalinApplyNo, cysalinApplySeq, cysalinDecideNo, cysalinDecideSeq, cysalinExchNo, 0
        , CASE WHEN @PassFlag = '1' THEN cysalinExchPassDate ELSE cysalinMarkDate END
      FROM dbo.fn_GetCysalinPrePayDT(@cysalinYear, '1')
    UNION ALL
    SELECT cysalinYear, cysalinApplyNo, cysalinApplySeq, cysalinDecideNo, cysalinDecideSeq, cysalinExchNo
        , CASE WHEN cysalinPreMoney <> 0 THEN 1 ELSE 0 END
        , CASE WHEN @PassFlag = '1' THEN cysalinExchPassDate ELSE cysalinMarkDate END
      FROM dbo.fn_GetCysalinPayDT(@cysalinYear, '1')
    DELETE FROM @V WHERE cysalinExchNo IS NULL OR 日期 IS NULL OR 日期 < ISNULL(@SDate, 日期) OR 日期 > ISNULL(@EDate, 日期)

    INSERT INTO @Exch
    SELECT I.cysalinYear, I.cysalinApplyNo, I.cysalinApplySeq, I.cysalinDecideNo, I.cysalinDecideSeq
        , I.cysalinOutlayYear, I.cysalinPlanCode, I.cysalinOutlayCode, I.briraViaNo, I.briraViaName
        , (SELECT dbo.WDateToCDate(V.日期) + ',' FROM @V V
            WHERE V.cysalinYear = I.cysalinYear AND V.cysalinApplyNo = I.cysalinApplyNo AND V.cysalinApplySeq = I.cysalinApplySeq
              AND V.cysalinDecideNo = I.cysalinDecideNo AND V.cysalinDecideSeq = I.cysalinDecideSeq
            ORDER BY V.日期, V.cysalinExchNo FOR XML PATH(''))
        , (SELECT CONVERT(varchar(20), V.cysalinExchNo) + ',' FROM @V V
            WHERE V.cysalinYear = I.cysalinYear AND V.cysalinApplyNo = I.cysalinApplyNo AND V.cysalinApplySeq = I.cysalinApplySeq
              AND V.cysalinDecideNo = I.cysalinDecideNo AND V.cysalinDecideSeq = I.cysalinDecideSeq
            ORDER BY V.日期, V.cysalinExchNo FOR XML PATH(''))
        , (SELECT CONVERT(varchar(20), V.cysalinExchNo) + ',' FROM @V V
            WHERE V.cysalinYear = I.cysalinYear AND V.cysalinApplyNo = I.cysalinApplyNo AND V.cysalinApplySeq = I.cysalinApplySeq
              AND V.cysalinDecideNo = I.cysalinDecideNo AND V.cysalinDecideSeq = I.cysalinDecideSeq AND V.沖轉 = 1
            ORDER BY V.日期, V.cysalinExchNo FOR XML PATH(''))
      FROM dbo.fn_GetMixDT(@cysalinYear, @cysalinOutlayYear, @PlanCode, @OutlayCode, @SDate, @EDate, NULL, @PassFlag, @cysalinIsAudit) I
    RETURN
END
GO
-- The money kept (保留數) from grant item @cysalinDecideSeq of case @cysalinApplyWordNum of year
-- @cysalinYear: what the next year decided on the items carried over from it (cysalinTransfer);
-- 0 when none was.
CREATE FUNCTION dbo.fn_GetReserveMoney (@cysalinYear smallint, @cysalinApplyWordNum varchar(200), @cysalinDecideSeq smallint)
RETURNS money
AS
BEGIN
    DECLARE @money money
    SELECT @money = ISNULL(SUM(DD.cysalinMoney), 0)
      FROM cysalinTransfer T
      JOIN cysalinDecideDtl DD ON DD.cysalinYear = T.cysalinNewYear AND DD.cysalinApplyNo = T.cysalinNewApplyNo
           AND DD.cysalinApplySeq = T.cysalinNewApplySeq AND DD.cysalinDecideNo = T.cysalinNewDecideNo AND DD.cysalinDecideSeq = T.cysalinNewDecideSeq
     WHERE T.cysalinOldYear = @cysalinYear AND T.cysalinOldApplyWordNum = @cysalinApplyWordNum AND T.cysalinOldDecideSeq = @cysalinDecideSeq
    RETURN @money
END
GO
-- The vouchers of one grant item's passed (@cysalinPassFlag) payments, and with @Kind
-- 'PayAndEstimate' also of its estimates: their numbers (@Field 'cysalinExchNo') or their pass
-- dates as ROC dates (@Field 'cysalinExchPassDate'), each once, in order, joined by ','; NULL when
-- there are none.
CREATE FUNCTION dbo.fn_GettsbPayExchNoOrExchPassDate (@cysalinYear smallint, @cysalinApplyNo int, @cysalinApplySeq smallint
    , @cysalinDecideNo int, @cysalinDecideSeq smallint, @Field varchar(50), @cysalinPassFlag varchar(1), @Kind varchar(20))
RETURNS nvarchar(4000)
AS
BEGIN
    RETURN STUFF((
        SELECT ',' + T.V
          FROM (SELECT DISTINCT CASE WHEN @Field = 'cysalinExchNo' THEN CONVERT(varchar(20), S.ExchNo) ELSE dbo.WDateToCDate(S.ExchPassDate) END AS V
                     , CASE WHEN @Field = 'cysalinExchNo' THEN S.ExchNo END AS N, S.ExchPassDate
                  FROM (SELECT PD.cysalinExchNo AS ExchNo, PD.cysalinExchPassDate AS ExchPassDate
                          FROM cysalinPayDtl PD
                          JOIN cysalinPay P ON P.cysalinYear = PD.cysalinYear AND P.cysalinApplyNo = PD.cysalinApplyNo
                               AND P.cysalinDecideNo = PD.cysalinDecideNo AND P.cysalinPayYear = PD.cysalinPayYear AND P.cysalinPayNo = PD.cysalinPayNo
                         WHERE PD.cysalinYear = @cysalinYear AND PD.cysalinApplyNo = @cysalinApplyNo AND PD.cysalinApplySeq = @cysalinApplySeq
                           AND PD.cysalinDecideNo = @cysalinDecideNo AND PD.cysalinDecideSeq = @cysalinDecideSeq
                           AND ISNULL(P.cysalinPassFlag, '0') = @cysalinPassFlag
                        UNION ALL
                        SELECT E.cysalinExchNo, E.cysalinExchPassDate
                          FROM cysalinEstimate E
                         WHERE @Kind = 'PayAndEstimate'
                           AND E.cysalinYear = @cysalinYear AND E.cysalinApplyNo = @cysalinApplyNo AND E.cysalinApplySeq = @cysalinApplySeq
                           AND E.cysalinDecideNo = @cysalinDecideNo AND E.cysalinDecideSeq = @cysalinDecideSeq
                           AND ISNULL(E.cysalinPassFlag, '0') = @cysalinPassFlag
                       ) S
               ) T
         WHERE T.V IS NOT NULL
         ORDER BY T.N, T.ExchPassDate
           FOR XML PATH('')), 1, 1, '')
END
GO
-- The estimates of the fund's general cases (actEstimate on actMain) of year @acmYear, of the
-- period @EstimateType (NULL both) and pass flag @PassFlag, in the columns of the estimate offset
-- report: the case's plan levels, unit, payee, memo, outlay, voucher and word number; the estimate,
-- what was paid against it (支出金額) and what was written back as overestimated (應付費用高估), and
-- the balances the report works out from them (no prepayment on a general case). An estimate counts
-- when its date (the estimate date with @ReportType 1, else its voucher's pass date) falls in ROC
-- year @acmYear up to month @ExchPassMonth, or before that year (an estimate carried into the year:
-- month 0 gives these alone).
CREATE FUNCTION dbo.fn_GetActEstimateAbateDT (@acmYear int = NULL, @EstimateType nvarchar(2) = '1', @ExchPassMonth int = 0
    , @ReportType int = 1, @PassFlag varchar(1) = '1')
RETURNS TABLE
AS
RETURN
SELECT dbo.fn_GetLevelPlan(X.aceOutlayYear, X.acePlanCode, 'code', 2) AS 業務計畫代碼
    , dbo.fn_GetLevelPlan(X.aceOutlayYear, X.acePlanCode, 'name', 2) AS 業務計畫名稱
    , dbo.fn_GetLevelPlan(X.aceOutlayYear, X.acePlanCode, 'code', 3) AS 工作計畫代碼
    , dbo.fn_GetLevelPlan(X.aceOutlayYear, X.acePlanCode, 'name', 3) AS 工作計畫名稱
    , dbo.fn_GetLevelPlan(X.aceOutlayYear, X.acePlanCode, 'code', 4) AS 分支計畫代碼
    , RIGHT(dbo.fn_GetLevelPlan(X.aceOutlayYear, X.acePlanCode, 'code', 4), 1) + '.'
        + dbo.fn_GetLevelPlan(X.aceOutlayYear, X.acePlanCode, 'name', 4) AS 子計畫名稱
    , X.dptName AS 組室別, X.acmPayName AS 債權人或支付對象, X.acmMemo AS 摘要
    , X.aceOutlayCode + X.oulOutlayName AS 用途別科目
    , ISNULL(dbo.WDateToCDate(X.aceExchPassDate), '') AS 傳票日期, ISNULL(CONVERT(varchar(20), X.aceExchNo), '') AS 傳票號碼
    , X.acmWordNum AS 動支編號
    , X.估列 AS 估列應付費用金額, CONVERT(decimal, 0) AS 預付費用金額, CONVERT(decimal, 0) AS 預付費用沖銷金額
    , CONVERT(decimal, 0) AS 預付費用賸餘款繳回, CONVERT(decimal, 0) AS 預付費用沖銷情形_餘額
    , X.估列 AS 應付未付金額, X.支出 AS 支出金額, X.高估 AS 應付費用高估
    , X.估列 - X.支出 - X.高估 AS 應付未付沖銷情形_餘額
    , X.估列 - (X.估列 - X.支出 - X.高估) AS 估列應付費用餘額
    , X.acePlanCode AS plnPlanCode
  FROM (
    SELECT E.aceOutlayYear, E.acePlanCode, E.aceOutlayCode, OC.oulOutlayName, DN.dptName, M.acmPayName, M.acmMemo, M.acmWordNum
        , E.aceExchNo, E.aceExchPassDate
        , CONVERT(decimal, ISNULL(E.aceEstimateMoney, 0)) AS 估列, CONVERT(decimal, ISNULL(E.aceAbateMoney, 0)) AS 支出
        , CONVERT(decimal, ISNULL(E.aceOverMoney, 0)) AS 高估
        , CASE WHEN @ReportType = 1 THEN E.aceEstimateDate ELSE E.aceExchPassDate END AS 日期
      FROM actEstimate E
      JOIN actMain M ON M.acmYear = E.acmYear AND M.acmNo = E.acmNo
      LEFT JOIN codOutlayCode OC ON OC.codCodeVer = E.aceOutlayYear AND OC.oulOutlayCode = E.aceOutlayCode
      LEFT JOIN codDepartName DN ON DN.dptCode = M.acmWorkUnitNo
     WHERE E.acmYear = @acmYear AND ISNULL(E.acePassFlag, '0') = @PassFlag
       AND (E.aceEstimateType = @EstimateType OR @EstimateType IS NULL)
  ) X
 WHERE YEAR(X.日期) - 1911 < @acmYear OR (YEAR(X.日期) - 1911 = @acmYear AND MONTH(X.日期) <= @ExchPassMonth)
GO
-- The money carried over to the next year from a case of year @acmYear, as report 06 (028
-- Report6.GetRpt06DT) shows it: the carry-over lines of actPayVisa that the year-end carry-over
-- writes (acvDesc N'歲出應付款結轉' for payables, @Kind '1'; N'保留數準備結轉' for reserves,
-- @Kind '2'; 022 CarryOverFun removes the same lines), drawn on case @acmNo (acmNoPrv, else
-- acmNo). Each of @acvNo, @acmNo1, @acvNo1, @acmNo2 and @acvNo2 narrows the lines when given
-- (NULL keeps every value). The pay numbers name the payment being reported; the carry-over lines
-- sit in payments of their own, so they do not narrow. 0 when there is none.
CREATE FUNCTION dbo.GetCarryOverMoneyForFinalReport (@acmYear int, @acmNo int, @acvNo int, @acmNo1 int, @acvNo1 int, @acmNo2 int, @acvNo2 int
    , @acpPayYear int, @acpPayNo int, @acvSubNo int, @Kind varchar(1))
RETURNS money
AS
BEGIN
    DECLARE @money money
    SELECT @money = ISNULL(SUM(PV.acvMoney), 0)
      FROM actPayVisa PV
     WHERE PV.acmYear = @acmYear
       AND ISNULL(PV.acmNoPrv, PV.acmNo) = @acmNo
       AND PV.acvDesc = (CASE WHEN @Kind = '1' THEN N'歲出應付款結轉' ELSE N'保留數準備結轉' END)
       AND (PV.acvNo = @acvNo OR @acvNo IS NULL)
       AND (PV.acmNo1 = @acmNo1 OR @acmNo1 IS NULL)
       AND (PV.acvNo1 = @acvNo1 OR @acvNo1 IS NULL)
       AND (PV.acmNo2 = @acmNo2 OR @acmNo2 IS NULL)
       AND (PV.acvNo2 = @acvNo2 OR @acvNo2 IS NULL)
    RETURN @money
END
GO
-- The attached files of the link between activity @ActKeys and entrusted case @PrjCaseKeys
-- (RelActEntrustDtl.attachFilesCode, the fimPK of its fileDetail rows), as report 06 (028
-- Report6.GetRpt06DT) adds them to the case's memo: each file's name with its extension, joined
-- with '、'. NULL when the link has no file.
CREATE FUNCTION dbo.GetActEntrustFilesMemo (@ActKeys varchar(200), @PrjCaseKeys varchar(200))
RETURNS nvarchar(4000)
AS
BEGIN
    DECLARE @memo nvarchar(4000)
    SELECT @memo = ISNULL(@memo + N'、', N'') + F.fidName + ISNULL(F.fidExtension, '')
      FROM RelActEntrustDtl R
      JOIN fileDetail F ON F.fimPK = R.attachFilesCode
     WHERE R.ActKeys = @ActKeys AND R.PrjCaseKeys = @PrjCaseKeys
    RETURN @memo
END
GO
-- A date of the GBA records, the ROC date text yyyMMdd (year - 1911), as a Gregorian date for the
-- exchange dates of the vouchers (039 ActFun.UpdateAcvExchNoV1); e.g. 1130515 gives 2024-05-15.
-- NULL or blank gives NULL.
CREATE FUNCTION dbo.fn_GBACDateToWDate (@parCDate varchar(20))
RETURNS datetime
AS
BEGIN
    SET @parCDate = LTRIM(RTRIM(@parCDate))
    IF ISNULL(@parCDate, '') = ''
        RETURN NULL
    RETURN CONVERT(datetime, CONVERT(varchar(4), CONVERT(int, LEFT(@parCDate, LEN(@parCDate) - 4)) + 1911)
        + '-' + SUBSTRING(@parCDate, LEN(@parCDate) - 3, 2) + '-' + RIGHT(@parCDate, 2))
END
GO
-- The lines of the payee batches of year @aceYear with their batch, for the payment notices by
-- e-mail (051 actPayeeSqlFun): one row per line, under the names the notices read; the amount
-- remitted is the line's transfer amount, the remittance date the batch's transfer date.
CREATE FUNCTION dbo.fn_GetActPayeeDataDT (@aceYear smallint)
RETURNS TABLE
AS
RETURN (
    SELECT PM.aceYear AS [年度], PM.aceNo AS [系統號], PD.acdNo AS [明細號]
         , MONTH(PM.aceSDate) AS [月份], PM.aceWordNum AS [批號]
         , PM.aceKind AS [費用種類代碼], K.pekName AS [費用種類名稱]
         , PD.acnSubKind AS [費用子類代碼], KD.pekName AS [費用子類名稱]
         , PD.acnDepCode AS [部門代碼], PD.acnDepName AS [部門名稱]
         , PD.acnEmpCode AS [員工代碼], PD.acnEmpName AS [員工姓名], PD.acnEMail AS [電子郵件]
         , PM.aceTransferDate AS [匯款日期], PD.acnMoney AS [應付金額], PD.acnTransferMoney AS [匯款金額]
         , PD.acnMemo AS [匯款備註], PD.acnRejectFlag AS [退件旗標]
      FROM actPayeeMain PM
      JOIN actPayeeDtl PD ON PD.aceYear = PM.aceYear AND PD.aceNo = PM.aceNo
      LEFT JOIN codActPayeeKind K ON K.pekCode = PM.aceKind
      LEFT JOIN codActPayeeKind KD ON KD.pekCode = PD.acnSubKind
     WHERE PM.aceYear = @aceYear
)
GO
-- The trip days of employee @empCode paid by line @acdNo of payee batch @aceYear/@aceNo, or by all
-- the employee's lines of the batch when @acdNo is NULL, for the payment notices (051
-- actPayeeSqlFun): each day as M/D, in date order, joined with ',', e.g. 3/5,3/12. A line reaches
-- its payment through its source key (the 13-part key of its actPayVisa line), the payment its
-- trips (actPayTrl of the employee, on the previous voucher number when one is set). NULL when
-- there is no trip day.
CREATE FUNCTION dbo.fn_GetTrlDateMemoByAceWordNum (@aceYear smallint, @aceNo int, @acdNo int, @empCode varchar(200))
RETURNS nvarchar(4000)
AS
BEGIN
    RETURN STUFF((
        SELECT ',' + CONVERT(varchar, MONTH(D.acdTrlDate)) + '/' + CONVERT(varchar, DAY(D.acdTrlDate))
          FROM (SELECT DISTINCT T.acdTrlDate
                  FROM actPayeeDtl PD
                  JOIN actPayVisa PV ON PD.acnSourKeys = LTRIM(ISNULL(PV.acmYear, 0)) + ':' + LTRIM(ISNULL(PV.acmNo, 0))
                           + ':' + LTRIM(ISNULL(PV.acvNo, 0)) + ':' + LTRIM(ISNULL(PV.acmNo1, 0)) + ':' + LTRIM(ISNULL(PV.acvNo1, 0))
                           + ':' + LTRIM(ISNULL(PV.acmNo2, 0)) + ':' + LTRIM(ISNULL(PV.acvNo2, 0)) + ':' + LTRIM(ISNULL(PV.acpPayYear, 0))
                           + ':' + LTRIM(ISNULL(PV.acpPayNo, 0)) + ':' + LTRIM(ISNULL(PV.acvSubNo, 0)) + ':0:0:' + LTRIM(ISNULL(PV.acmNoPrv, 0))
                  JOIN actPayTrl P ON P.acmYear = PV.acmYear AND P.acmNo = ISNULL(PV.acmNoPrv, PV.acmNo) AND P.acpTrlEmpCode = @empCode
                  JOIN actPayDtlTrl T ON T.acmYear = P.acmYear AND T.acpTrlNo = P.acpTrlNo AND T.acmTrlNo = P.acmTrlNo
                 WHERE PD.aceYear = @aceYear AND PD.aceNo = @aceNo AND PD.acnEmpCode = @empCode
                   AND (@acdNo IS NULL OR PD.acdNo = @acdNo)) D
         ORDER BY D.acdTrlDate
           FOR XML PATH('')), 1, 1, '')
END
GO
