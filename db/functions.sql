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
